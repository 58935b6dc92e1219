/*
 * Shared base for steps that insert a new action into a business object's action menu at a chosen
 * position. Apply places the action right after an anchor action, or first when there is no
 * anchor. It then creates the action, lets SetActionProperties fill it and saves it with
 * UpdateAction. Subclasses extend SetActionProperties and CheckActionProperties for their own
 * fields. CanApply requires an unused key and an existing anchor. IsApplied recomputes the
 * expected order and level and compares them with the stored action.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public abstract class AddActionMenuStepBase : IBusinessObjectCustomizationStep
    {
        public AddActionMenuStepBase(ActionType actionType, long businessObjectId, string key, string captionKey, string pictureId, string menuKeyToAddAfter)
        {
            Id = businessObjectId;
            this.key = key;
            this.captionKey = captionKey;
            this.pictureId = pictureId;
            this.menuKeyToAddAfter = menuKeyToAddAfter;
            this.actionType = actionType;
        }

        /// <summary>
        /// Level must be 1 or more; without this overload level stays null and the created action
        /// keeps the level CreateAction gave it.
        /// </summary>
        public AddActionMenuStepBase(ActionType actionType, long businessObjectId, string key, string captionKey, string pictureId, string menuKeyToAddAfter, int level)
            : this(actionType, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter)
        {
            if (level < 1)
                throw new System.ArgumentException("level");

            this.level = level;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            // With the anchor at order 4 the new action goes to order 5; with no anchor it goes to
            // order 1.
            int atOrder = 1;
            if (!string.IsNullOrEmpty(menuKeyToAddAfter))
                atOrder = businessObject.GetActionByKey(menuKeyToAddAfter).Order + 1;

            IUpdatableActionInfo actionData = businessObject.CreateAction(actionType, key, atOrder);
            SetActionProperties(actionData);
            businessObject.UpdateAction(actionData);
        }

        protected virtual void SetActionProperties(IUpdatableActionInfo actionData)
        {
            actionData.CaptionKey = captionKey;
            actionData.PictureId = pictureId;

            if (level != null)
            {
                // Level can only be lowered from the value CreateAction assigned; e.g. created at
                // level 2, a requested level 3 throws while level 1 is set.
                if (level.Value > actionData.Level)
                    throw new System.InvalidOperationException(string.Format("Level value can not be increased. Maximum value: [{0}], Assigned value: [{1}].", actionData.Level, level.Value));
                actionData.Level = level.Value;
            }
        }

        public virtual bool CanApply(BusinessObjectBase businessObject)
        {
            // A key already present blocks the step, so Apply does not create a second action with
            // it; an anchor, when given, must exist because Apply reads its order.
            return
                !businessObject.ActionExists(key) &&
                (string.IsNullOrEmpty(menuKeyToAddAfter) || businessObject.ActionExists(menuKeyToAddAfter));
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            if (!businessObject.ActionExists(key))
                return false;

            var actionData = businessObject.GetActionByKey(key);

            return
                CheckActionProperties(businessObject, actionData);
        }

        /// <summary>
        /// The expected level follows the anchor: one deeper after a MenuStructure action, the same
        /// level after any other type, and 1 with no anchor; an explicit level overrides all of
        /// these.
        /// </summary>
        protected virtual bool CheckActionProperties(BusinessObjectBase businessObject, IUpdatableActionInfo actionData)
        {
            int atOrder = 1;
            int atLevel = 1;
            if (!string.IsNullOrEmpty(menuKeyToAddAfter))
            {
                var keyAction = businessObject.GetActionByKey(menuKeyToAddAfter);
                atOrder = keyAction.Order + 1;
                if (keyAction.Type == ActionType.MenuStructure)
                    atLevel = keyAction.Level + 1;
                else
                    atLevel = keyAction.Level;
            }
            if (level != null)
                atLevel = level.Value;

            // Caption and picture are compared case-insensitively through EmptyOrEqual, while
            // type, order and level must match exactly.
            return
                captionKey.EmptyOrEqual(actionData.CaptionKey, System.StringComparison.InvariantCultureIgnoreCase) &&
                pictureId.EmptyOrEqual(actionData.PictureId, System.StringComparison.InvariantCultureIgnoreCase) &&
                actionData.Type == actionType &&
                actionData.Order == atOrder &&
                actionData.Level == atLevel;
        }

        /// <summary>
        /// Shared tail used by the subclasses' ToString texts.
        /// </summary>
        protected string GetActionPropertiesDescription()
        {
            string description = "caption key [" + (captionKey ?? "NULL") + "] and picture [" + (pictureId ?? "NULL") + "].";
            if (string.IsNullOrEmpty(menuKeyToAddAfter))
                description += " Place it as first";
            else
                description += " Place it after [" + (menuKeyToAddAfter ?? "NULL") + "]";
            if (level != null)
                description += string.Format(" with level [{0}]", level.Value);

            return description;
        }

        protected readonly string key;
        protected readonly string captionKey;
        protected readonly string pictureId;
        protected readonly string menuKeyToAddAfter;
        /// <summary>
        /// Null when no level was requested; then SetActionProperties leaves the level alone and
        /// CheckActionProperties derives it from the anchor.
        /// </summary>
        protected readonly int? level;
        private readonly ActionType actionType;
    }
}
