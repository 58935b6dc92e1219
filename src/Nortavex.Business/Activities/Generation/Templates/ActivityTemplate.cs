/*
 * Turns one stored activity template into in-memory settings that generation code reads. Init
 * first gathers named SQL queries from the overridable OnGetData and runs them together in one
 * transactional script, giving tables keyed by query name. It then opens the template's business
 * item, and InitFields copies the item's properties and builds the Attachments and Relations lists
 * from the two base tables. The item is closed afterwards whether or not loading succeeded.
 * Subclasses extend the load by adding their own queries and reading the resulting tables, with
 * the base keys left in place.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Activities.Generation.Templates
{
    /// <summary>
    /// Template base: Init loads extra tables and the business item, then fills fields; subclasses
    /// add queries through OnGetData and fields through InitFields.
    /// </summary>
    public abstract class ActivityTemplate : IActivityTemplate
    {
        /// <summary>
        /// One static trace source is shared by every template instance and subclass; in this class
        /// only the catch in Init writes to it.
        /// </summary>
        protected static TraceSource ts = new TraceSource("Business.Activities.Generation");
        #region Properties
        public long Id { get; set; }
        public long BoId { get; set; }
        public string Replacements { get; set; }
        public string Subject { get; set; }
        public string Text { get; set; }
        public long LanguageID { get; set; }
        public long PriorityDimensionId { get; set; }
        public long FlagDimensionId { get; set; }
        public long StatusDimensionId { get; set; }
        public string Keywords { get; set; }
        public long PrivateDimensionId { get; set; }
        /// <summary>
        /// Each concrete template supplies this value; nothing in this class reads it.
        /// </summary>
        public abstract string GeneratedBusinessObjectGuid { get; }

        /// <summary>
        /// The list of attachments for the template.
        /// </summary>
        public readonly List<AttachmentTemplate> Attachments = new List<AttachmentTemplate>();

        /// <summary>
        /// The list of relations for the template.
        /// </summary>
        public readonly List<RelationTemplate> Relations = new List<RelationTemplate>();

        #region Active Responsibility
        /// <summary>
        /// These three stay null until InitFields runs, where each is built from a pair of item
        /// properties: a text value and an id.
        /// </summary>
        public PlaceholderConfigurableField AssignedToTeam { get; set; }
        public PlaceholderConfigurableField AssignedToPersonnel { get; set; }
        public PlaceholderConfigurableField AssignedFromPersonnel { get; set; }
        #endregion
        #endregion Properties

        /// <summary>
        /// Template lists are appended to, so calling Init twice on one instance duplicates
        /// attachments and relations.
        /// </summary>
        public virtual void Init(long templateId)
        {
            Id = templateId;
            // The queries run before the try block, so a database failure here propagates without
            // being traced and with no item open that would need closing.
            IDictionary<string, OblaTec.BW2Browser.Tools.Table> myTables = GetDataByTemplate(templateId);
            BusinessItem bi = null;
            try
            {
                // bi is assigned before the null check so the finally block can see whatever was
                // opened.
                bi = Portal.CurrentInstance.OpenItem(templateId, BusinessItem.OpenStyle.Normal);
                // A missing item becomes an ArgumentException, which is logged and rethrown by the
                // catch below.
                if (bi == null)
                {
                    throw new ArgumentException(string.Format("No template is found by id {0}", templateId));
                }
                InitFields(myTables, bi);
            }
            catch (Exception e)
            {
                ts.Error(e, "Failed to load activity template");
                // A bare throw keeps the original exception and stack trace after it has been
                // traced.
                throw;
            }
            finally
            {
                // The item is closed on every path once opened.
                if (!BusinessItem.IsNullOrClosed(bi))
                {
                    bi.Close();
                }
            }
        }
        protected virtual void InitFields(IDictionary<string, OblaTec.BW2Browser.Tools.Table> tables, BusinessItem bi)
        {
            // Both keys must have been added in OnGetData; an override that omits them makes the
            // lookup throw.
            var docData = tables["DocumentsLinks"];
            var relData = tables["AdditionalRelations"];
            #region Main.
            BoId = bi.Properties["ActivityTemplate_Boid"].ValueAsInt64;
            Replacements = bi.Properties["ActivityTemplate_Replacements"].ValueAsString;
            Subject = bi.Properties["ActivityTemplate_Subject"].ValueAsString;
            Text = bi.Properties["ActivityTemplate_Remarks"].ValueAsString;
            LanguageID = bi.Properties["ActivityTemplate_Language_Dimension_ID"].ValueAsInt64;
            PriorityDimensionId = bi.Properties["ActivityTemplate_Priority_Dimension_ID"].ValueAsInt64;
            FlagDimensionId = bi.Properties["ActivityTemplate_Flag_Dimension_ID"].ValueAsInt64;
            StatusDimensionId = bi.Properties["ActivityTemplate_Status_Dimension_ID"].ValueAsInt64;
            Keywords = bi.Properties["ActivityTemplate_Keywords"].ValueAsString;
            PrivateDimensionId = bi.Properties["ActivityTemplate_Private_Dimension_ID"].ValueAsInt64;

            #endregion Main.

            #region Active Responsibility
            // Each responsibility field takes the text property first and the matching _ID
            // property second, for example the AssignedTo_Team text and AssignedTo_Team_ID.
            AssignedToTeam = new PlaceholderConfigurableField(
                bi.Properties["ActivityTemplate_AssignedTo_Team"].ValueAsString,
                bi.Properties["ActivityTemplate_AssignedTo_Team_ID"].ValueAsInt64);
            AssignedToPersonnel = new PlaceholderConfigurableField(
                bi.Properties["ActivityTemplate_AssignedTo_Personnel"].ValueAsString,
                bi.Properties["ActivityTemplate_AssignedTo_Personnel_ID"].ValueAsInt64);
            AssignedFromPersonnel = new PlaceholderConfigurableField(
                bi.Properties["ActivityTemplate_AssignedFrom_Personnel"].ValueAsString,
                bi.Properties["ActivityTemplate_AssignedFrom_Personnel_ID"].ValueAsInt64);
            #endregion
            #region Documents.            
            // Attachments come only from documents not in the recycle bin, per the query in
            // OnGetData.
            for (var i = 0; i <= docData.RowCount - 1; i++)
            {
                // One attachment is created per linked document row; Size is read as a 32-bit
                // value while the ids are read as 64-bit.
                var template = new AttachmentTemplate
                {
                    Guid = docData.GetValueAsString(i, "Document_Guid"),
                    Name = docData.GetValueAsString(i, "Document_Name"),
                    Type = docData.GetValueAsString(i, "Document_Type"),
                    Size = docData.GetValueAsInt32(i, "Document_Size"),
                    LanguageId = docData.GetValueAsInt64(i, "Document_Language_Dimension_ID"),
                    Subject = docData.GetValueAsString(i, "Document_Subject"),
                    WordAutomationConfigurationXml = docData.GetValueAsString(i, "Document_WordAutomationConfigurationXML"),
                    SerialLetterStatusDimensionId = docData.GetValueAsInt64(i, "Document_SerialLetter_Status_Dimension_ID")
                };
                Attachments.Add(template);
            }
            #endregion Documents.
            #region Additional relations.            
            // With no relation rows, the loop body never runs and Relations keeps whatever it
            // already held.
            for (var i = 0; i <= relData.RowCount - 1; i++)
            {
                var template = new RelationTemplate
                {
                    RelatedItemId = relData.GetValueAsInt64(i, "ItemAdditionalRelation_Related_Item_ID"),
                    PriorityDimensionId = relData.GetValueAsInt64(i, "ItemAdditionalRelation_Priority_Dimension_ID"),
                    FlagDimensionId = relData.GetValueAsInt64(i, "ItemAdditionalRelation_Flag_Dimension_ID"),
                    Remarks = relData.GetValueAsString(i, "ItemAdditionalRelation_Remarks")
                };
                Relations.Add(template);
            }
            #endregion Additional relations.
        }

        #region Helpers
        /// <summary>
        /// All queries run in one script within one transaction, so the tables are read
        /// consistently; with no queries nothing is executed.
        /// </summary>
        private IDictionary<string, OblaTec.BW2Browser.Tools.Table> GetDataByTemplate(long templateID)
        {
            IDictionary<string, string> queries = new Dictionary<string, string>();

            // Subclasses add to the same dictionary, so reusing the key DocumentsLinks or
            // AdditionalRelations makes Dictionary.Add throw an ArgumentException before any query
            // runs.
            OnGetData(queries, templateID);
            IDictionary<string, OblaTec.BW2Browser.Tools.Table> res =
                new Dictionary<string, OblaTec.BW2Browser.Tools.Table>();
            // The base OnGetData always adds two queries, so this early return is reached only
            // when an override skips the base call; InitFields then fails on its first table
            // lookup.
            if (queries.Count == 0)
            {
                return res;
            }
            OblaTec.BW2Browser.Database.ResultSet result = null;
            using (var dbs = Portal.CurrentInstance.CreateDBScript())
            {
                // Beginning a transaction and committing all transactions on execute makes every
                // select in the script run inside one transaction that is committed when Execute
                // finishes.
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();
                foreach (var key in queries)
                {
                    dbs.AddSelect(key.Key, key.Value);
                }
                // The result set is kept in a variable declared outside the using block, so its
                // tables are read after the script has been disposed.
                result = dbs.Execute();
            }
            foreach (var key in queries.Keys)
            {
                // Each table is fetched by the same key it was selected under.
                res.Add(key, result.GetTable(key));
            }
            return res;
        }
        /// <summary>
        /// Get data on subclasses build the queries over this method:
        /// sqlQueries.Add(tableName, myQuery);
        /// </summary>
        protected virtual void OnGetData(IDictionary<string, string> sqlQueries, long templateId)
        {
            // The template id is written straight into the SQL text; for templateId 42 the filter
            // becomes DocumentLink_Item_ID = 42, selecting every document linked to that item.
            sqlQueries.Add("DocumentsLinks",
                $@"SELECT * 
FROM terpDocumentsLinks 
JOIN terpDocuments ON DocumentLink_Document_ID = Document_ID
WHERE Document_RecycleBin=0 AND DocumentLink_Item_ID = {templateId}");

            // Additional relations are matched on the template item itself, one row per related
            // item, each with its own priority, flag and remarks.
            sqlQueries.Add("AdditionalRelations",
                $@"SELECT *
FROM terpItemsAdditionalRelations
WHERE ItemAdditionalRelation_Item_ID = {templateId}");
        }
        #endregion Helpers
    }
}
