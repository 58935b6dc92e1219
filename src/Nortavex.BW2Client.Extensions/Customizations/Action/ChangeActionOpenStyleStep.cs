/*
 * Sets how items are opened from an existing action, using the OpenStyle enum. CanApply needs only
 * the action key to exist. Apply overwrites ItemOpenStyle and saves through UpdateAction, and
 * IsApplied compares the stored style with the requested one.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class ChangeActionOpenStyleStep : IBusinessObjectCustomizationStep
    {
        private readonly string key;
        private readonly OpenStyle itemOpenStyle;

        public ChangeActionOpenStyleStep(long businessObjectId, string key, OpenStyle itemOpenStyle)
        {
            Id = businessObjectId;
            this.key = key;
            this.itemOpenStyle = itemOpenStyle;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            actionData.ItemOpenStyle = itemOpenStyle;

            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // There is no type check, so any existing action accepts a new open style.
            return businessObject.ActionExists(key);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            return actionData.ItemOpenStyle == itemOpenStyle;
        }

        public override string ToString()
        {
            return string.Format("Change action [{0}] item open style to [{1}]", key, itemOpenStyle);
        }
    }
}
