/*
 * Adds a menu action of type Method that invokes a named method, reusing the base step for
 * placement, caption, picture and level. The method name is written after the base properties.
 * IsApplied reports the step done only when the stored name matches exactly, case-sensitively.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class AddActionMethodStep : AddActionMenuStepBase
    {
        private readonly string methodName;

        public AddActionMethodStep(long businessObjectId, string key, string methodName, string captionKey, string pictureId, string menuKeyToAddAfter)
            : base(ActionType.Method, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter)
        {
            // A null or empty method name is refused at construction, before any business object
            // is touched.
            if (string.IsNullOrEmpty(methodName))
                throw new ArgumentException("methodName");

            this.methodName = methodName;
        }

        public AddActionMethodStep(long businessObjectId, string key, string methodName, string captionKey, string pictureId, string menuKeyToAddAfter, int level)
            : base(ActionType.Method, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter, level)
        {
            if (string.IsNullOrEmpty(methodName))
                throw new ArgumentException("methodName");

            this.methodName = methodName;
        }

        protected override void SetActionProperties(IUpdatableActionInfo actionData)
        {
            base.SetActionProperties(actionData);
            actionData.MethodName = methodName;
        }

        protected override bool CheckActionProperties(BusinessObjectBase businessObject, IUpdatableActionInfo actionData)
        {
            // The method name check runs first and short-circuits the base comparison, which would
            // otherwise also look up the anchor action.
            return
                string.Equals(actionData.MethodName, methodName) &&
                base.CheckActionProperties(businessObject, actionData);
        }

        public override string ToString()
        {
            return "Create action [" + key + "] with method [" + methodName + "], " + GetActionPropertiesDescription();
        }
    }
}
