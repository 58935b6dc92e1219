/*
 * Sets up a create-item menu action for a single target business object and checks whether it is
 * already set up. CanApply requires the target object to exist in the portal configuration and to
 * have every property named in the defaults. SetActionProperties writes the target guid and a
 * three-column defaults table into the action data. CheckActionProperties reads that table back
 * into a name-to-value dictionary and compares it with the wanted defaults, so the table writer
 * and reader must stay in step.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Customizations.Action {
    /// <summary>
    /// Adds an action that creates one business object, with default property values keyed by
    /// property name.
    /// </summary>
    public class AddActionCreateItemStep:AddActionMenuStepBase {
        /// <summary>
        /// Guid of the business object the action creates; CanApply returns false unless the
        /// configuration's business object infos contain it.
        /// </summary>
        private readonly string createItemGuid;
        /// <summary>
        /// Property name to default value; a null value is shown as NULL in ToString and written to
        /// the table as an empty string.
        /// </summary>
        private readonly Dictionary<string, string > defaultValues;

        public AddActionCreateItemStep(long businessObjectId, string key, string createItemGuid, Dictionary<string, string> defaultValues, string captionKey, string pictureId, string menuKeyToAddAfter) : base(ActionInfo.ActionType.CreateItem, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter) {
            this.createItemGuid = createItemGuid;
            this.defaultValues = defaultValues;
        }

        public AddActionCreateItemStep(long businessObjectId, string key, string createItemGuid, Dictionary<string, string> defaultValues, string captionKey, string pictureId, string menuKeyToAddAfter, int level) : base(ActionInfo.ActionType.CreateItem, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter, level) {
            this.createItemGuid = createItemGuid;
            this.defaultValues = defaultValues;
        }

        public override bool CanApply(BusinessObjectBase businessObject) {
            if (!base.CanApply(businessObject))
                return false;            
            
            // A hard cast: a business object that is not a BusinessItem throws here instead of
            // making CanApply return false.
            var bi = ((BusinessItem)businessObject);
                        
            if (!bi.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(createItemGuid))
                return false;

            // The indexer is read only after the Exists check above has passed.
            BusinessObjectInfo businessObjectInfo = bi.Portal.ConfigurationInfo.BusinessObjectInfos[createItemGuid];

            // Every default value must name a property of the target object, otherwise the step
            // cannot apply.
            foreach (string propertyName in defaultValues.Keys) {
                if (!businessObjectInfo.PropertyInfos.KeyExists(propertyName))
                    return false;
            }

            // An empty defaults dictionary reaches this line, so then only the target object's
            // existence is checked.
            return true;
        }
        
        protected override void SetActionProperties(IUpdatableActionInfo actionData) {
            base.SetActionProperties(actionData);            
            
            actionData.CreateItemGuid = createItemGuid;
            actionData.DefaultValues = BuildDefaultValuesTable(defaultValues);
        }
        
        protected override bool CheckActionProperties(BusinessObjectBase businessObject, IUpdatableActionInfo actionData) {
            if (!base.CheckActionProperties(businessObject, actionData))
                return false;            
            
            Dictionary<string, string> currentDefaultValues = BuildDefaultValuesDictionary(actionData.DefaultValues);
            // Equal counts and an empty Except mean the same name-value pairs; for example, wanted
            // {A=1, B=2} against stored {A=1, B=3} leaves (B, 2), so the check returns false.
            return defaultValues.Count == currentDefaultValues.Count && !defaultValues.Except(currentDefaultValues).Any();
        }
        
        public override string ToString() {
            return $"Create action [{key}] to create item [{createItemGuid}] with {GetValueAssignmentText()}, {GetActionPropertiesDescription()}";
        }

        private string GetValueAssignmentText() {
            // Exactly one value shows the pair, for example [Status] = [Open]; zero or several
            // values show a count, such as [0] property values to assign.
            if (defaultValues.Count == 1)
                return $"[{defaultValues.Keys.Single()}] = [{defaultValues.Values.Single() ?? "NULL"}]";

            return $"[{defaultValues.Count}] property values to assign";
        }
        
        private Table BuildDefaultValuesTable(Dictionary<string, string> defaultValues) {
            var result = new Table();
            result.Columns.Add("BusinessObjectGuid", DataTypeEnum.tString);
            result.Columns.Add("Name", DataTypeEnum.tString);
            result.Columns.Add("Value", DataTypeEnum.tString);
            // One row per default value; with no values the table is empty.
            result.Rows.Add(defaultValues.Count);

            var names = defaultValues.Keys.ToList();
            // Sorting keeps the row order stable, so keys B and A are always written as row 0 for
            // A and row 1 for B.
            names.Sort();
            
            // Index walks the rows that were already added above, so SetValue fills rows that
            // exist.
            int index = 0;
            foreach (string name in names) {
                // Every row uses the shared marker as its guid, since there is one target object.
                result.SetValue(index, "BusinessObjectGuid", "BW2UnionDefaultValues");
                result.SetValue(index, "Name", name);
                // Null is stored as an empty string, like in the group variant.
                result.SetValue(index, "Value", defaultValues[name] ?? "");
                index++;
            }

            return result;
        }

        private Dictionary<string, string> BuildDefaultValuesDictionary(Table tb) {
            var result = new Dictionary<string, string>();

            // Every row is read, including rows written with another guid, and its values go into
            // one flat dictionary.
            for (int rowIndex = 0; rowIndex < tb.RowCount; rowIndex++) {
                string name = tb.GetValueAsString(rowIndex, "Name");
                string value = tb.GetValueAsString(rowIndex, "Value");

                // The guid column is ignored here; a repeated name makes Add throw.
                result.Add(name, value);
            }
            
            return result;
        }
    }
}
