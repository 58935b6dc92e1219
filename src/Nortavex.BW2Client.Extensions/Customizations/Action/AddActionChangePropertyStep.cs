/*
 * Adds a property-change action to a business object's menu. Each action carries a set of property
 * name/value pairs, while the base step handles menu placement. The base Apply creates the action
 * and calls SetActionProperties, which turns the dictionary into a Name/Value/Null table.
 * IsApplied reads that table back into a dictionary and compares it with the requested one. A null
 * value is stored as empty text with the Null flag set, so null and empty stay distinct through
 * the round trip.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.Utils;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class AddActionChangePropertyStep : AddActionMenuStepBase
    {
        /// <summary>
        /// Maps property name to target value; a null value means the property is to be set to
        /// null. Every key must exist on the business object for CanApply to pass.
        /// </summary>
        private readonly Dictionary<string, string> propertyValues;

        public AddActionChangePropertyStep(long businessObjectId, string key, Dictionary<string, string> propertyValues, string captionKey, string pictureId, string menuKeyToAddAfter) 
            : base(ActionType.PropertyChange, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter)
        {
            this.propertyValues = propertyValues;
        }

        public AddActionChangePropertyStep(long businessObjectId, string key, Dictionary<string, string> propertyValues, string captionKey, string pictureId, string menuKeyToAddAfter, int level)
            : base(ActionType.PropertyChange, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter, level)
        {
            this.propertyValues = propertyValues;
        }

        /// <summary>
        /// Beyond the base key and anchor checks, refuses when any listed property is missing on
        /// the business object; an empty dictionary passes this loop.
        /// </summary>
        public override bool CanApply(BusinessObjectBase businessObject)
        {
            if (!base.CanApply(businessObject))
                return false;

            foreach (var propName in this.propertyValues.Keys)
                if (!businessObject.PropertyExists(propName))
                    return false;

            return true;
        }

        protected override void SetActionProperties(IUpdatableActionInfo actionData)
        {
            base.SetActionProperties(actionData);
            // Runs after the base has set caption, picture and level, so only the property table
            // is added here.
            actionData.ChangePropertyValues = BuildChangePropertyTable(this.propertyValues);
        }


        protected override bool CheckActionProperties(BusinessObjectBase businessObject, IUpdatableActionInfo actionData)
        {
            if (!base.CheckActionProperties(businessObject, actionData))
                return false;

            // The stored table is decoded with the same Null-flag convention used when writing it,
            // so null values compare as null.
            var existingPropertyValues = BuildChangePropertyDictionary(actionData.ChangePropertyValues);

            // Equal counts plus an empty set difference mean both dictionaries hold the same
            // pairs; e.g. requested {A=1} against stored {A=1, B=2} fails on the count, and {A=1}
            // against {A=2} fails because the pair A=1 is left after Except.
            return
                this.propertyValues.Count == existingPropertyValues.Count &&
                !this.propertyValues.Except(existingPropertyValues).Any();
        }

        public override string ToString()
        {
            return "Create change property action [" + key + "] with " + GetPropertyChangeText() + ", " + GetActionPropertiesDescription();
        }

        private string GetPropertyChangeText()
        {
            // A single property is described in full, e.g. [Status] = [NULL]; more than one is
            // described only by count.
            if (this.propertyValues.Count == 1)
                return "[" + propertyValues.Keys.Single() + "] = [" + (propertyValues.Values.Single() ?? "NULL") + "]";
            return string.Format("[{0}] property values to change", this.propertyValues.Count);
        }

        private Table BuildChangePropertyTable(Dictionary<string, string> propertyValues)
        {
            var tb = new Table();
            tb.Columns.Add("Name", DataTypeEnum.tString);
            tb.Columns.Add("Value", DataTypeEnum.tString);
            tb.Columns.Add("Null", DataTypeEnum.tBoolean);
            // All rows are allocated up front, then filled by index below.
            tb.Rows.Add(propertyValues.Count);

            var propertyNames = propertyValues.Keys.ToList();
            // Sorting gives the table a fixed row order that does not depend on dictionary
            // enumeration order.
            propertyNames.Sort();

            int rowIndex = 0;
            foreach (var prop in propertyNames)
            {
                tb.SetValue(rowIndex, "Name", prop);
                // A null value is written as empty text here, and the Null column below records
                // that it was null.
                tb.SetValue(rowIndex, "Value", propertyValues[prop] ?? "");
                tb.SetValue(rowIndex, "Null", propertyValues[prop] == null);
                rowIndex++;
            }

            return tb;
        }



        private Dictionary<string, string> BuildChangePropertyDictionary(Table tb)
        {
            var result = new Dictionary<string, string>();
            for (int i = 0; i < tb.RowCount; i++)
            {
                string propertyName = tb.GetValueAsString(i, "Name");
                // The Null flag wins over the stored text, restoring null values written by
                // BuildChangePropertyTable; a name repeated in the table makes Add throw.
                string propertyValue = tb.GetValueAsBoolean(i, "Null") ? null : tb.GetValueAsString(i, "Value");

                result.Add(propertyName, propertyValue);
            }

            return result;
        }
    }
}
