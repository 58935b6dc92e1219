/*
 * Replaces the SQL restriction of an existing action, found by its key, and can also set the
 * restriction style. Apply reads the action, writes the new values and hands them back with
 * UpdateAction. IsApplied reads the stored action and compares it with the step's values. CanApply
 * only checks that the key exists.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    /// <summary>
    /// Replaces an action's SQL restriction and, optionally, its restriction style.
    /// </summary>
    public class ChangeActionRestrictionStep : IBusinessObjectCustomizationStep
    {
        private readonly string key;
        private readonly string sqlRestriction;
        /// <summary>
        /// Null when the step was built without a style; then neither Apply nor IsApplied touches
        /// the style.
        /// </summary>
        private readonly ActionInfo.ActionRestrictionStyle? sqlRestrictionStyle;

        public ChangeActionRestrictionStep(long businessObjectId, string key, string sqlRestriction)
        {
            Id = businessObjectId;
            this.key = key;
            this.sqlRestriction = sqlRestriction;
        }

        /// <summary>
        /// Chains to the three-argument constructor first, so the key and restriction are set
        /// before the style is checked.
        /// </summary>
        public ChangeActionRestrictionStep(long businessObjectId, string key, string sqlRestriction, ActionInfo.ActionRestrictionStyle sqlRestrictionStyle) : this(businessObjectId, key, sqlRestriction)
        {
            // None is not accepted as a style for this step.
            if (sqlRestrictionStyle == ActionInfo.ActionRestrictionStyle.None)
                throw new System.ArgumentException("sqlRestrictionStyle");

            this.sqlRestrictionStyle = sqlRestrictionStyle;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            // A null or empty value is written as given; IsApplied then treats either one as
            // matching an empty stored value.
            actionData.SqlRestriction = sqlRestriction;

            // Without a style the existing style is left unchanged.
            if(sqlRestrictionStyle != null)
                actionData.SqlRestrictionStyle = sqlRestrictionStyle.Value;

            // The changes made to actionData are passed back to the business object here.
            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            return businessObject.ActionExists(key);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Expects the key to exist, as checked by CanApply.
            var actionData = businessObject.GetActionByKey(key);
            // Null and empty restrictions count as equal; otherwise the comparison ignores case.
            if (string.IsNullOrEmpty(actionData.SqlRestriction) && string.IsNullOrEmpty(sqlRestriction) ||
                string.Equals(actionData.SqlRestriction, sqlRestriction, System.StringComparison.InvariantCultureIgnoreCase))
            {
                // The style is checked only when the step sets one.
                if (sqlRestrictionStyle != null)
                    return actionData.SqlRestrictionStyle == sqlRestrictionStyle.Value;
                return true;
            }

            return false;
        }

        public override string ToString()
        {
            // TruncateTo limits the restriction to 50 characters with an ellipsis, so long SQL
            // stays readable in the step description.
            string result = "Change action [" + key + "] sqlRestriction to [" + sqlRestriction.TruncateTo(50, addEllipsis: true) + "]";

            if (sqlRestrictionStyle != null)
                result += string.Format(", sqlRestrictionStyle [{0}]", sqlRestrictionStyle.Value);

            return result;
        }


    }
}
