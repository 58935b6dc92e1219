/*
 * Changes the group structure type of an existing menu-structure action. CanApply allows only
 * actions of type MenuStructure. Apply writes the new type and saves the action, and IsApplied
 * compares the stored type with the requested one.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class ChangeActionGroupingStep : IBusinessObjectCustomizationStep
    {
        private readonly string key;
        private readonly ActionInfo.GroupStructureType groupStructureType;

        public ChangeActionGroupingStep(long businessObjectId, string key, ActionInfo.GroupStructureType groupStructureType)
        {
            Id = businessObjectId;
            this.key = key;
            this.groupStructureType = groupStructureType;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            actionData.GroupStructureType = groupStructureType;
       
            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);

            // Any type other than MenuStructure makes the step inapplicable.
            return
                actionData.Type == ActionInfo.ActionType.MenuStructure;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
           var actionData = businessObject.GetActionByKey(key);
            // Only the stored group structure value is compared here; the action type is not
            // rechecked.
            return actionData.GroupStructureType == groupStructureType;
        }

        public override string ToString()
        {
            return string.Format("Change menu [{0}] group structure type to [{1}]", key, groupStructureType);
        }
    }
}
