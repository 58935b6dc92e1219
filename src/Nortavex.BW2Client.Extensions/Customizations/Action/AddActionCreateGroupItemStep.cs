/*
 * Adds a create-item action whose target is a business object group, along with default property
 * values for the new item. The defaults dictionary maps a member object GUID to property
 * name/value pairs, and the empty-string key holds shared values that belong to no particular
 * member. CanApply adds configuration checks on top of the base check: the group, the member keys
 * and every property name must resolve. SetActionProperties flattens the defaults into a
 * three-column table on the action. CheckActionProperties reads that table back into a dictionary
 * and compares it with the configured one. Shared values are written under a marker in place of
 * the empty key and turned back into it on reading.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Customizations.Action {
    public class AddActionCreateGroupItemStep:AddActionMenuStepBase {
        /// <summary>
        /// Written to the BusinessObjectGuid column in place of the empty key, because shared
        /// values need a non-empty GUID in the table; on reading it is matched ignoring case.
        /// </summary>
        private const string BW2UnionDefaultValues = "BW2UnionDefaultValues";
        
        private readonly string createItemGroupGuid;
        /// <summary>
        /// Outer key is a member object GUID, or the empty string for shared values; inner key is
        /// the property name. A null value is written to the table as an empty string.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, string>> defaultValues;

        public AddActionCreateGroupItemStep(long businessObjectId, string key, string createItemGroupGuid, Dictionary<string, Dictionary<string, string>> defaultValues, string captionKey, string pictureId, string menuKeyToAddAfter) : base(ActionInfo.ActionType.CreateItem, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter) {
            this.createItemGroupGuid = createItemGroupGuid;
            this.defaultValues = defaultValues;
        }

        public AddActionCreateGroupItemStep(long businessObjectId, string key, string createItemGroupGuid, Dictionary<string, Dictionary<string, string>> defaultValues, string captionKey, string pictureId, string menuKeyToAddAfter, int level) : base(ActionInfo.ActionType.CreateItem, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter, level) {
            this.createItemGroupGuid = createItemGroupGuid;
            this.defaultValues = defaultValues;
        }

        /// <summary>
        /// Returns false in these cases: the group is unknown, a member-specific key is not in the
        /// group's member list or not a configured object, one of that key's property names is
        /// missing from the object, or a shared property name exists on no group member.
        /// </summary>
        public override bool CanApply(BusinessObjectBase businessObject) {
            if (!base.CanApply(businessObject))
                return false;            
            
            // An argument that is not a BusinessItem throws InvalidCastException here.
            var bi = ((BusinessItem)businessObject);
                        
            if (!bi.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(createItemGroupGuid))
                return false;

            // The member list is a comma-separated string. Entries are used exactly as split, and
            // Contains below compares them case-sensitively.
            string[] groupMemberGuids = bi.Portal.ConfigurationInfo.BusinessObjectGroupInfos[createItemGroupGuid].MembersGUID.Split(',');
            // Shared property names not yet found on any object. Names are struck out ignoring
            // case as soon as some object has them.
            var valuesToSet = new HashSet<string>(StringComparer.InvariantCultureIgnoreCase);

            if (defaultValues.ContainsKey(string.Empty)) {
                foreach (string key in defaultValues[string.Empty].Keys)
                    valuesToSet.Add(key);
            }
            
            // For example, defaults {"": {Status}, "A": {Name}} pass here only if A is a group
            // member with a Name property. If A also has Status, the shared set becomes empty.
            foreach (string businessObjectGuid in defaultValues.Keys) {
                if (string.IsNullOrEmpty(businessObjectGuid))
                    continue;                
                
                if (!groupMemberGuids.Contains(businessObjectGuid))
                    return false;

                if (!bi.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(businessObjectGuid))
                    return false;

                BusinessObjectInfo businessObjectInfo = bi.Portal.ConfigurationInfo.BusinessObjectInfos[businessObjectGuid];

                foreach (string propertyName in defaultValues[businessObjectGuid].Keys) {
                    if (!businessObjectInfo.PropertyInfos.KeyExists(propertyName))
                        return false;
                }

                // ToList iterates over a copy, so removing from the set during the loop does not
                // invalidate the enumerator.
                foreach (string propertyName in valuesToSet.ToList()) {
                    if (businessObjectInfo.PropertyInfos.KeyExists(propertyName))
                        valuesToSet.Remove(propertyName);
                }
            }

            // Members that are not configured objects are skipped here rather than failing. The
            // loop stops once every shared name has been found.
            foreach (string memberGuid in groupMemberGuids) {
                if (!valuesToSet.Any())
                    break;

                if (!bi.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(memberGuid))
                    continue;

                BusinessObjectInfo memberInfo = bi.Portal.ConfigurationInfo.BusinessObjectInfos[memberGuid];

                foreach (string propertyName in valuesToSet.ToList()) {
                    if (memberInfo.PropertyInfos.KeyExists(propertyName))
                        valuesToSet.Remove(propertyName);
                }
            }
            
            // A shared property that none of the group members has makes the step inapplicable.
            // Group members are checked even when no member-specific values are given.
            if (valuesToSet.Any())
                return false;
                
            return true;
        }
        
        protected override void SetActionProperties(IUpdatableActionInfo actionData) {
            base.SetActionProperties(actionData);            
            
            // The group GUID, not a single object GUID, is stored as the item to create.
            actionData.CreateItemGuid = createItemGroupGuid;            
            actionData.DefaultValues = BuildDefaultValuesTable(defaultValues);
        }
        
        protected override bool CheckActionProperties(BusinessObjectBase businessObject, IUpdatableActionInfo actionData) {
            if (!base.CheckActionProperties(businessObject, actionData))
                return false;            
            
            // The stored table is read back before comparing, so a change made to the action
            // outside this step makes the check fail.
            Dictionary<string, Dictionary<string, string>> currentDefaultValues = BuildDefaultValuesDictionary(actionData.DefaultValues);
            return DictionariesEqual(defaultValues, currentDefaultValues);
        }

        private bool DictionariesEqual(Dictionary<string, Dictionary<string, string>> first, Dictionary<string, Dictionary<string, string>> second) {
            // Two dictionaries are equal when they have the same count and every outer key of the
            // first has an equal inner dictionary in the second. Entry order does not matter.
            return first.Count == second.Count && first.Keys.All(k => second.ContainsKey(k) && DictionariesEqual(first[k], second[k]));
        }
        
        private bool DictionariesEqual(Dictionary<string, string> first, Dictionary<string, string> second) {
            // With equal counts and no pair of the first missing from the second, both hold the
            // same pairs. Keys and values are compared case-sensitively through KeyValuePair
            // equality.
            return first.Count == second.Count && !first.Except(second).Any();
        }
        
        public override string ToString() {
            return $"Create action [{key}] to create item from group [{createItemGroupGuid}] with {GetValueAssignmentText()}, {GetActionPropertiesDescription()}";
        }

        private string GetValueAssignmentText() {
            // A single pair is shown directly, e.g. {"A": {"Status": "Open"}} gives "[Status] =
            // [Open]", and a null value shows as NULL. Any other shape shows the total, e.g. "[3]
            // property values to assign", or "[0]" when empty.
            if (defaultValues.Count == 1 && defaultValues.Values.Single().Count == 1)
                return $"[{defaultValues.Values.Single().Keys.Single()}] = [{defaultValues.Values.Single().Values.Single() ?? "NULL"}]";

            return $"[{defaultValues.Values.Select(x => x.Count).Sum()}] property values to assign";
        }
        
        private Table BuildDefaultValuesTable(Dictionary<string, Dictionary<string, string>> defaultValues) {
            var result = new Table();
            result.Columns.Add("BusinessObjectGuid", DataTypeEnum.tString);
            result.Columns.Add("Name", DataTypeEnum.tString);
            result.Columns.Add("Value", DataTypeEnum.tString);
            // The argument is the total pair count. For example, 2 shared values plus 3 member
            // values gives 5, matching the rows filled by index below.
            result.Rows.Add(defaultValues.Values.Select(x => x.Count).Sum());

            var businessObjectGuids = defaultValues.Keys.ToList();
            // Sorting the GUIDs and the names fixes the row order, so the same dictionary always
            // produces the same table. The empty key sorts first.
            businessObjectGuids.Sort();
            
            int index = 0;
            foreach (string businessObjectGuid in businessObjectGuids) {
                var names = defaultValues[businessObjectGuid].Keys.ToList();
                names.Sort();
                
                foreach (var name in names) {
                    result.SetValue(index, "BusinessObjectGuid", businessObjectGuid == string.Empty ? BW2UnionDefaultValues : businessObjectGuid);                    
                    result.SetValue(index, "Name", name);
                    result.SetValue(index, "Value", defaultValues[businessObjectGuid][name] ?? "");
                    index++;
                }
            }

            return result;
        }
        
        /// <summary>
        /// Inverse of BuildDefaultValuesTable. Rows are grouped by their GUID column, and the
        /// marker is mapped back to the empty key.
        /// </summary>
        private Dictionary<string, Dictionary<string, string>> BuildDefaultValuesDictionary(Table tb) {
            var result = new Dictionary<string, Dictionary<string, string>>();

            for (int rowIndex = 0; rowIndex < tb.RowCount; rowIndex++) {
                string businessObjectGuid = tb.GetValueAsString(rowIndex, "BusinessObjectGuid");
                string name = tb.GetValueAsString(rowIndex, "Name");
                string value = tb.GetValueAsString(rowIndex, "Value");

                if (string.Equals(BW2UnionDefaultValues, businessObjectGuid, StringComparison.InvariantCultureIgnoreCase))
                    businessObjectGuid = string.Empty;
                
                if (!result.ContainsKey(businessObjectGuid))
                    result.Add(businessObjectGuid, new Dictionary<string, string>());
                         
                // A repeated name under the same GUID makes Add throw ArgumentException.
                result[businessObjectGuid].Add(name, value);
            }
            
            return result;
        }
    }
}
