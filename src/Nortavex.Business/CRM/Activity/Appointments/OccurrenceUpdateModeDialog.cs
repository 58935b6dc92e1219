/*
 * Shows a dialog that asks which update mode to apply to an appointment occurrence and reports the
 * mode tied to the clicked button. The static AskOccurrenceUpdateMode creates the dialog, passes
 * in the allowed modes, shows it and returns the chosen mode, or null if the dialog closes without
 * a choice. OnLayoutComplete enables only the buttons whose mode is allowed, and OnControlEvent
 * maps a clicked button back to its mode and closes with OK.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;

using System;
using System.Collections.Generic;
using System.Linq;

using static Nortavex.Business.Constants.Activities;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class OccurrenceUpdateModeDialog : BusinessItem
    {
        /// <summary>
        /// Keys must match control names in the dialog's layout; a key with no matching control is
        /// skipped when buttons are enabled.
        /// </summary>
        private readonly Dictionary<string, OccurrenceUpdateMode> buttonModes = new Dictionary<string, OccurrenceUpdateMode>
        {
            {"btnOccurrence", OccurrenceUpdateMode.Occurrence},
            {"btnRecurrence", OccurrenceUpdateMode.Recurrence},
            {"btnThisAndFutureOccurrences", OccurrenceUpdateMode.ThisAndFutureOccurrences}
        };

        /// <summary>
        /// Starts empty, so without a SetAllowedModes call every mapped button ends up disabled; a
        /// null argument is treated the same way.
        /// </summary>
        private OccurrenceUpdateMode[] allowedModes = Array.Empty<OccurrenceUpdateMode>();
        OccurrenceUpdateMode selectedMode;

        public void SetAllowedModes(OccurrenceUpdateMode[] allowedModes)
        {
            this.allowedModes = allowedModes ?? Array.Empty<OccurrenceUpdateMode>();
        }

        public OccurrenceUpdateMode SelectedMode => selectedMode;

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            foreach (var pair in buttonModes)
            {
                var button = Host[pair.Key];
                if (button != null)
                {
                    button.Enabled = allowedModes.Contains(pair.Value);
                }
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // TryGetValue writes selectedMode through out even when the sender is not a mapped
            // button, so SelectedMode is meaningful only after the dialog has closed with OK.
            if (e.Name == "Click" && buttonModes.TryGetValue(sender.Name, out selectedMode))
            {
                DialogResult = BW2DialogResult.OK;
            }
        }

        public static OccurrenceUpdateMode? AskOccurrenceUpdateMode(BusinessItem item, OccurrenceUpdateMode[] allowedModes, OccurrenceUpdateMode defaultMode)
        {
            // Without an interactive session no dialog is shown and defaultMode is returned as is,
            // even if it is not among allowedModes.
            if (!item.Application.Interactive)
            {
                return defaultMode;
            }
            var dialog = (OccurrenceUpdateModeDialog)item.CreateItem(Constants.Activities.Objects.OccurrenceUpdateModeDialog.Guid, false);
            // Set before ShowDialog so that OnLayoutComplete has these modes available when it
            // sets the buttons' enabled state.
            dialog.SetAllowedModes(allowedModes);
            if (dialog.ShowDialog() == BW2DialogResult.OK)
            {
                return dialog.SelectedMode;
            }
            // Null means the dialog closed without a mode being picked, which callers have to tell
            // apart from a real choice.
            return null;
        }
    }
}
