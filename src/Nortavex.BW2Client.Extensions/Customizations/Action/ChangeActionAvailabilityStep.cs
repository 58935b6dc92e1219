/*
 * Sets where an existing action is offered, using a flag set of ControlActionAvailability values.
 * The constructor rejects a value that has both SingleSelect and MultipleSelect, or neither
 * ContextMenu nor Ribbon. Every instance therefore holds at most one selection mode and at least
 * one place. Apply overwrites the whole flag value, and IsApplied requires an exact match, so
 * extra flags on the stored action count as not applied.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class ChangeActionAvailabilityStep : IBusinessObjectCustomizationStep
    {
        private readonly string key;
        private readonly ControlActionAvailability actionAvailability;
     
        public ChangeActionAvailabilityStep(long businessObjectId, string key, ControlActionAvailability actionAvailability)
        {
            // Validation runs before any field is assigned, so an invalid value throws and no
            // instance is produced.
            this.AssertActionAvailabilityInControls(actionAvailability);
            this.AssertActionAvailabilityInRibbon(actionAvailability);
            this.Id = businessObjectId;
            this.key = key;
            this.actionAvailability = actionAvailability;
        }

        private void AssertActionAvailabilityInControls(ControlActionAvailability actionAvailability)
        {
            // Both select flags together are refused; neither of them is allowed and shows as "Not
            // available" in the description.
            if (actionAvailability.HasFlag(ControlActionAvailability.SingleSelect) 
                && actionAvailability.HasFlag(ControlActionAvailability.MultipleSelect))
                    throw new ArgumentException("actionAvailability");

        }

        private void AssertActionAvailabilityInRibbon(ControlActionAvailability actionAvailability)
        {
            // At least one of ContextMenu or Ribbon must be set.
            if (!actionAvailability.HasFlag(ControlActionAvailability.ContextMenu) 
                && !actionAvailability.HasFlag(ControlActionAvailability.Ribbon))
                    throw new ArgumentException("actionAvailability");
        }
        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            actionData.ControlActionAvailability = actionAvailability;

            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
           // Only existence is checked; any action type is accepted.
           return businessObject.ActionExists(key);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            return actionData.ControlActionAvailability == actionAvailability;
        }

        public override string ToString()
        {
            return "Change action [" + key + "] availability in controls to [" + GetActionAvailabilityInControlsText(actionAvailability) + 
                "] and available in  [" + GetActionAvailabilityInRibbonText(actionAvailability) +"]";
        }

        private string GetActionAvailabilityInControlsText(ControlActionAvailability actionAvailability)
        {
            // SingleSelect is tested first; the constructor keeps both select flags from being set
            // together.
            if (this.actionAvailability.HasFlag(ControlActionAvailability.SingleSelect)) return ControlActionAvailability.SingleSelect.ToString();
            if (this.actionAvailability.HasFlag(ControlActionAvailability.MultipleSelect)) return ControlActionAvailability.MultipleSelect.ToString();
            return "Not available";
        }

        private string GetActionAvailabilityInRibbonText(ControlActionAvailability actionAvailability)
        {
            // E.g. ContextMenu with Ribbon gives "ContextMenu and Ribbon", and Ribbon alone gives
            // "Ribbon"; the result is never empty because the constructor requires one of the two.
            string description = string.Empty;
            if (this.actionAvailability.HasFlag(ControlActionAvailability.ContextMenu)) description += ControlActionAvailability.ContextMenu.ToString();
            if (this.actionAvailability.HasFlag(ControlActionAvailability.Ribbon))
            {
                if (!string.IsNullOrEmpty(description)) description += " and ";
                description += ControlActionAvailability.Ribbon.ToString();
            }
            return description;
        }
    }
}
