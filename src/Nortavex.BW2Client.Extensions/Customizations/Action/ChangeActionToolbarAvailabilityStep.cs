/*
 * Sets whether one action, found by its key, is shown in the toolbar. Apply reads the action info,
 * changes ShowInToolbar and writes the info back through UpdateAction. IsApplied compares the enum
 * value directly, and both methods assume the key exists, which CanApply checks.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Action {
    public class ChangeActionToolbarAvailabilityStep:IBusinessObjectCustomizationStep {
        private readonly string key;
        private readonly ActionInfo.ActionShowInToolbar actionToolbarAvailability;

        public long Id { get; }

        public ChangeActionToolbarAvailabilityStep(long businessObjectId, string key, ActionInfo.ActionShowInToolbar actionToolbarAvailability) {
            Id = businessObjectId;
            this.key = key;
            this.actionToolbarAvailability = actionToolbarAvailability;
        }

        public void Apply(BusinessObjectBase businessObject) {
            var actionInfo = businessObject.GetActionByKey(key);

            actionInfo.ShowInToolbar = actionToolbarAvailability;

            businessObject.UpdateAction(actionInfo);
        }

        public bool CanApply(BusinessObjectBase businessObject) {
            return businessObject.ActionExists(key);
        }

        public bool IsApplied(BusinessObjectBase businessObject) {
            // An exact enum match is required; no other value counts as applied.
            return (businessObject.GetActionByKey(key).ShowInToolbar == actionToolbarAvailability);
        }
        
        public override string ToString() {
            return $"Change action [{key}] toolbar availability to [{actionToolbarAvailability}]";
        }
    }
}
