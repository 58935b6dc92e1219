/*
 * Reads tag folder rows for a set of folder business object GUIDs, except when the view is one of
 * the email draft, outbox or spam views. GetTagFolderStructure checks the inputs and the view
 * first. GetSelectIdentifiersQuery then builds the SQL from a named template, filling in an
 * optional TOP clause and an OR chain of identifier conditions from GetIdentifierSqlWhere. Each
 * returned row becomes a TagFolderInfo holding its id, business object id and parent id.
 */
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer
{
    public class TagFolderStructureProvider : ITagFolderStructureProvider
    {
        protected readonly Portal portal;
        /// <summary>
        /// Views whose business object id is in this list get no tag folders, as checked by
        /// ViewSupportsTagFolders.
        /// </summary>
        private readonly long[] viewsWithDisabledTagFolders = new long[]
        {
            Business.Constants.Activities.Objects.EmailDrafts.Id,
            Business.Constants.Activities.Objects.EmailOutbox.Id,
            Business.Constants.Activities.Objects.EmailSpam.Id,
            Business.Constants.Activities.Objects.TeamEmailDrafts.Id,
            Business.Constants.Activities.Objects.TeamEmailOutbox.Id,
            Business.Constants.Activities.Objects.TeamEmailSpam.Id
        };

        public TagFolderStructureProvider(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Returns an empty list when no folder object GUIDs are given, or when the view is in the
        /// disabled list. When maxFolders is null, no TOP limit is applied.
        /// </summary>
        public virtual async Task<IEnumerable<TagFolderInfo>> GetTagFolderStructure(IEnumerable<string> folderBusinessObjectGuids, long? viewBusinessObjectId, uint? maxFolders)
        {
            // Both checks run before any SQL is built, so no query is sent for an empty GUID list
            // or a disabled view.
            if (folderBusinessObjectGuids.IsEmpty() || !ViewSupportsTagFolders(viewBusinessObjectId))
            {
                return Enumerable.Empty<TagFolderInfo>();
            }

            string sql = GetSelectIdentifiersQuery(folderBusinessObjectGuids, maxFolders);
            // ToList runs the row conversion before the method returns, so a failing conversion
            // throws here rather than later, when the caller enumerates.
            return (await portal.GetTableAsync(sql)).GetTableRows()
                .Select(row =>
                {
                    long id = System.Convert.ToInt64(row["Dimension_ID"]);
                    long boId = System.Convert.ToInt64(row["Dimension_BOID"]);
                    long parentId = System.Convert.ToInt64(row["Dimension_Parent_Dimension_ID"]);

                    return new TagFolderInfo
                    {
                        Id = id,
                        BusinessObjectId = boId,
                        ParentId = parentId
                    };
                })
                .ToList();
        }

        protected virtual string GetSelectIdentifiersQuery(IEnumerable<string> folderBusinessObjectGuids, uint? maxFolders)
        {
            string whereCondition = GetIdentifierSqlWhere(folderBusinessObjectGuids);
            string topCondition = string.Empty;
            if (maxFolders.HasValue)
            {
                // For example, a maxFolders of 50 gives " TOP 50", with its leading space, which
                // fills the runtime_top entry below.
                topCondition = $" TOP {maxFolders.Value}";
            }

            // The SQL template uses the placeholder [{IDFIELD}], which is bound here to the
            // dimension id column. The conditions are wrapped in parentheses so the OR chain stays
            // grouped inside the template.
            var identifierCondition = "(" + whereCondition.Replace("[{IDFIELD}]", "terpDimensions.Dimension_ID") + ")";
            // These keys name the runtime values that ReplaceSQL substitutes into the template.
            var dictionary = new Dictionary<string, string>
                {
                    { "runtime_top", topCondition },
                    { "runtime_identifiercondition", identifierCondition },
                };

            return portal.Application.StartItem.ReplaceSQL("[{SQLTemplate.ExplorerTags.SelectIdentifiers}]", false, dictionary, false);
        }

        protected virtual string GetIdentifierSqlWhere(IEnumerable<string> folderBusinessObjectGuids)
        {
            // Each GUID's condition gets its own parentheses, and the conditions are joined by OR.
            // For two GUIDs the result has the form "(condA) OR (condB)".
            return string.Join(" OR ", folderBusinessObjectGuids.Select(i => $"({BusinessSuiteBase.GetIdentifierSqlWhere(null, null, i)})"));
        }

        /// <summary>
        /// When no view is given, tag folders are allowed.
        /// </summary>
        protected virtual bool ViewSupportsTagFolders(long? viewBusinessObjectId)
        {
            if (!viewBusinessObjectId.HasValue)
            {
                return true;
            }

            // Any view id outside viewsWithDisabledTagFolders is allowed.
            return !viewsWithDisabledTagFolders.Contains(viewBusinessObjectId.Value);
        }
    }
}
