/*
 * Replaces the method an existing Method action calls, moving it from an expected original method
 * to a custom one. CanApply demands a Method action still pointing at originalMethod, so the swap
 * happens only from that starting state. Apply writes customMethod and saves, and IsApplied checks
 * that customMethod is in place.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class ChangeActionMethodStep : IBusinessObjectCustomizationStep
    {
        private readonly string key;
        private readonly string originalMethod;
        private readonly string customMethod;

        public ChangeActionMethodStep(long businessObjectId, string key, string originalMethod, string customMethod)
        {
            Id = businessObjectId;
            this.key = key;
            this.originalMethod = originalMethod;
            this.customMethod = customMethod;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            actionData.MethodName = customMethod;

            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            IUpdatableActionInfo actionData = businessObject.GetActionByKey(key);

            // The comparison is ordinal and case-sensitive; an action already calling some other
            // method makes the step inapplicable.
            return
                actionData.Type == ActionType.Method &&
                string.Equals(actionData.MethodName, originalMethod);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            IUpdatableActionInfo actionData = businessObject.GetActionByKey(key);

            // After Apply, CanApply turns false because the method no longer equals
            // originalMethod, unless the two names are the same.
            return
                string.Equals(actionData.MethodName, customMethod);

        }

        public override string ToString()
        {
            return "Change action [" + key + "] method to [" + customMethod + "]";
        }
    }
}
