/*
 * Assigns identifiers to an item by scripting additional-relation items into a DBScript. The
 * identifiers are terpDimensions rows matched by GetIdentifierSqlWhere for the tag object and the
 * owner business object. Codes are mapped to identifier ids through a lazily built dictionary,
 * which is loaded on first use and kept for the helper's lifetime. Callers either add only the
 * missing assignments (CreateAssignmentsToDBScript) or also queue deletion of assignments whose
 * identifier is not among the given codes (OverwriteAssignmentsToDBScript). Both read the existing
 * assignments from the database first and return only the codes that were newly scripted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Portal = OblaTec.BW2Browser.Portal;
using static Nortavex.Business.Constants;

namespace Nortavex.Connectivity.DataImport
{
	public class IdentifierAssignmentHelper
	{ 
        /// <summary>
        /// One row of terpItemsAdditionalRelations: the relation id, the item it belongs to and the
        /// identifier it points at.
        /// </summary>
        public class Assignment
        {
            public long Id { get; }
            public long ItemId { get; }
            public long IdentifierId { get; }

            internal Assignment(OblaTec.BW2Browser.Tools.Table t, int index)
            {
                Id = Convert.ToInt64(t.GetValue(index, "ItemAdditionalRelation_ID"));
                ItemId = Convert.ToInt64(t.GetValue(index, "ItemAdditionalRelation_Item_ID"));
                IdentifierId = Convert.ToInt64(t.GetValue(index, "ItemAdditionalRelation_Related_Item_ID"));
            }
        }
        
		#region PROPERTIES

        /// <summary>
        /// Maps code to identifier id. The query runs on the first Value access, not in the
        /// constructor, and a duplicate non-empty code makes that access throw
        /// InvalidOperationException.
        /// </summary>
        protected Lazy<Dictionary<string, long>> AssignableIdentifierCodes;

        public string OwnerBusinessObjectGuid { get; }

		#endregion

		#region LIFECYCLE

		public IdentifierAssignmentHelper(string ownerBusinessObjectGuid)
		{
			this.OwnerBusinessObjectGuid = ownerBusinessObjectGuid;

            this.AssignableIdentifierCodes = new Lazy<Dictionary<String, Int64>>(() =>
            {
                var result = new Dictionary<String, Int64>();

                String query = @"SELECT Dimension_ID, Dimension_Code FROM terpDimensions WHERE " + OblaTec.BusinessSuite.BusinessSuiteBase.GetIdentifierSqlWhere(Nortavex.Business.Constants.Common.Objects.Tag.Guid, boGuid: ownerBusinessObjectGuid);
                // The where fragment may carry the [{IDFIELD}] placeholder, which is replaced here
                // with the key column of terpDimensions.
                query = query.Replace("[{IDFIELD}]", "Dimension_ID");
                var queryTable = Portal.CurrentInstance.GetTableNoCacheUpdate(query);

                for (int i = 0; i < queryTable.RowCount; i++)
                {
                    var id = Convert.ToInt64(queryTable.GetValue(i, 0));
                    var code = Convert.ToString(queryTable.GetValue(i, 1));

                    // Identifiers without a code are skipped, since they can never be looked up by
                    // code.
                    if (String.IsNullOrEmpty(code))
                    {
                        continue; // code equals empty string or null
                    }

                    if (result.ContainsKey(code))
                    {
                        throw new InvalidOperationException(String.Format("Identifier code [{0}] is not unique. Found identifiers with ids [{1}] and [{2}]", code, id, result[code]));
                    }

                    result.Add(code, id);
                }

                return result;
            });
		}

		#endregion

        #region METHODS

        protected IEnumerable<Assignment> GetExistingAssignments(Int64 itemId)
        {
            // An id of 0 means the item is not in the database yet, so it cannot have assignments
            // and no query is run.
            if (itemId == 0)
            {
                return new Assignment[] { };
            }

            var t = Portal.CurrentInstance.GetTableNoCacheUpdate(
@"SELECT ItemAdditionalRelation_ID, ItemAdditionalRelation_Item_ID, ItemAdditionalRelation_Related_Item_ID
FROM terpItemsAdditionalRelations
WHERE ItemAdditionalRelation_Item_ID = " + itemId);

            var result = new Assignment[t.RowCount];

            for (int i = 0; i < t.RowCount; i++)
            {
                result[i] = new Assignment(t, i);
            }

            return result;
        }

        /// <summary>
        /// Returns 0 for an unknown code, and callers treat 0 as not resolvable.
        /// </summary>
        protected Int64 TryResolveIdentifier(string code)
        {
            if (!this.AssignableIdentifierCodes.Value.ContainsKey(code))
            {
                return 0;
            }

            return this.AssignableIdentifierCodes.Value[code];
        }

        /// <summary>
        /// Scripts one assignment and returns true, or returns false when existingAssignments
        /// already links the identifier; it throws ArgumentException when the code has no
        /// identifier. For an item without a database id, the relation's item field gets a
        /// ResolveID built from the item's id, BOID and GUID instead of a number.
        /// </summary>
        protected Boolean CreateAssignmentToDBScript(ItemUniqueId itemId, String code, IEnumerable<Assignment> existingAssignments, DBScript dbs)
        {
            var identifierId = this.TryResolveIdentifier(code);

            if (identifierId == 0)
            {
                throw new ArgumentException("Code " + code + " cannot be resolved to an identifier id");
            }

            if (existingAssignments.Where(x => x.IdentifierId == identifierId).Any())
            {
                return false;
            }

            var bAssignment = Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Guid, false);
            
            if(itemId.Id != 0)
            {
                bAssignment.Properties["ItemAdditionalRelation_Item_ID"].Value = itemId.Id;
            }
            else
            {
                bAssignment.Properties["ItemAdditionalRelation_Item_ID"].Value = new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(itemId.Id, itemId.Boid, itemId.Guid));
            }
                
            bAssignment.Properties["ItemAdditionalRelation_Related_Item_ID"].Value = identifierId;
            
            bAssignment.SaveAndCloseToDBScript(dbs, false);

            return true;
        }

        private IEnumerable<String> CreateAssignmentsToDBScript(ItemUniqueId itemId, IEnumerable<String> codes, IEnumerable<Assignment> existingAssignments, DBScript dbs)
        {
            var result = new List<String>();

            // distinct identifier codes
            foreach (var code in codes.Distinct())
            {
                if (this.CreateAssignmentToDBScript(itemId, code, existingAssignments, dbs))
                {
                    result.Add(code);
                }
            }

            return result;
        }

        public IEnumerable<String> CreateAssignmentsToDBScript(ItemUniqueId itemId, IEnumerable<String> codes, DBScript dbs)
        {
            return this.CreateAssignmentsToDBScript(itemId, codes, this.GetExistingAssignments(itemId.Id), dbs);
        }

        /// <summary>
        /// Example: existing identifiers {1,2} and codes mapping to {2,3}. The relation to 1 is
        /// queued for deletion, 2 is left alone, and 3 is created, so only its code is returned. An
        /// unknown code maps to 0 here and then throws in CreateAssignmentToDBScript, after the
        /// deletions are already in dbs.
        /// </summary>
        public IEnumerable<String> OverwriteAssignmentsToDBScript(ItemUniqueId itemId, IEnumerable<String> codes, DBScript dbs)
        {
            var existingAssignments = this.GetExistingAssignments(itemId.Id); 
            IEnumerable<long> ids = codes.Select(x => this.TryResolveIdentifier(x));
            var toDelete = existingAssignments.Where(x => !ids.Contains(x.IdentifierId)).Select(x => x.Id);

            foreach (var assignmentId in toDelete)
            {
                dbs.AddDeleteItemUnchecked(assignmentId, Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Id);
            }

            // The re-read still lists the relations queued for deletion, but their identifiers
            // match none of the requested codes, so they cannot suppress a creation.
            return this.CreateAssignmentsToDBScript(itemId, codes, this.GetExistingAssignments(itemId.Id), dbs);
        }

        #endregion
    }
}
