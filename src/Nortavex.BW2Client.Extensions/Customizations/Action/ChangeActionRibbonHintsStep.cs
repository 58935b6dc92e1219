/*
 * Sets the ribbon hints string of one action, found by its key, and reports whether the action
 * already holds that string. CanApply only checks that the key exists, and Apply and IsApplied
 * both rely on that.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Action {
    public class ChangeActionRibbonHintsStep:IBusinessObjectCustomizationStep {
        private readonly string key;
        private readonly string ribbonHints;

        public long Id { get; }

        public ChangeActionRibbonHintsStep(long businessObjectId, string key, string ribbonHints) {
            Id = businessObjectId;
            this.key = key;
            this.ribbonHints = ribbonHints;
        }

        public void Apply(BusinessObjectBase businessObject) {
            var actionInfo = businessObject.GetActionByKey(key);

            // The changed info takes effect only once it is passed back through UpdateAction.
            actionInfo.RibbonProperties = ribbonHints;
            businessObject.UpdateAction(actionInfo);
        }

        public bool CanApply(BusinessObjectBase businessObject) {
            return businessObject.ActionExists(key);
        }

        public bool IsApplied(BusinessObjectBase businessObject) {
            var actionInfo = businessObject.GetActionByKey(key);
            // Null and empty count as equal. Otherwise the strings are compared ignoring case, so
            // "Large" matches "large".
            return (string.IsNullOrEmpty(actionInfo.RibbonProperties) && string.IsNullOrEmpty(ribbonHints)) || (string.Equals(actionInfo.RibbonProperties, ribbonHints, StringComparison.InvariantCultureIgnoreCase));
        }

        public override string ToString() {
            return $"Change action [{key}] ribbon hints to [{ribbonHints.TruncateTo(50, true)}]";
        }
    }
}
