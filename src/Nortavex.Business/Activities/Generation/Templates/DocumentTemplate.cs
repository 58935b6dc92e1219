/*
 * Loads a document template by id and keeps the values a generator needs to create a document from
 * it. Init reads three result sets in one call, in fixed order: the template joined with its
 * document type, the template's additional relations, and its security settings. It then opens the
 * type's template document read-only and copies its metadata. That item stays open until Dispose
 * closes it, so Init comes first and Dispose after use. DocumentLinkTemplate and
 * DocumentSecuritySettings each hold one relation target or one settings row.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business.Activities.Generation.Common;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Templates
{
    public class DocumentTemplate : IActivityTemplate
    {
        /// <summary>
        /// Fixed to the document business object, so generated items are documents.
        /// </summary>
        public virtual string GeneratedBusinessObjectGuid
        {
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Code", "CD0401:Clone Detection", Justification = "Blindly generated class.")]
            get { return Constants.DocumentManagement.Objects.Document.Guid; }
        }

        public OblaTec.BW2Browser.BusinessObjects.BusinessItem DocumentBusinessItem { get; set; }

        public long TemplateId { get; set; }
        public long DocumentTemplateId { get; set; }
        public string DocumentTemplateName { get; set; }
        public long PrivateDimensionId { get; set; }
        public PlaceholderConfigurableField AssignedToPersonnel { get; set; }

        public int DocumentSize { get; set; }
        public string DocumentSubject { get; set; }
        public long DocumentTypeId { get; set; }
        public long LanguageId { get; set; }
        public bool AutoSaveVersion { get; set; }
        public string WordAutomationConfigurationXml { get; set; }
        public long SerialLetterStatusDimensionId { get; set; }
        public string Replacements { get; set; }

        public long PriorityId { get; set; }
        public long FlagId { get; set; }

        public List<DocumentLinkTemplate> DocumentLinkTemplate { get; set; }
        public List<DocumentSecuritySettings> DocumentSecuritySettings { get; set; }

        public virtual void Init(long templateId)
        {
            // Indexes 0, 1 and 2 must match the order of the selects in GetDataByTemplate.
            Table[] templates = this.GetDataByTemplate(templateId);

            // One table with one row.
            Table t = templates[0];
            // Exactly one row is accepted. A missing template, or one whose document type does not
            // match in the inner join, gives 0 rows; that or any other count throws
            // InvalidOperationException reporting the count.
            if (t.RowCount != 1)
            {
                throw new InvalidOperationException(
                    $"Document template {templateId} cannot be loaded. Found {t.RowCount} data entries instead of 1."
                    + $" Check, that the template exists and has a valid document type item assigned.");
            }

            this.TemplateId = t.GetValueAsInt64(0, "DocumentTemplate_ID");
            // This id comes from the document type, not the template, and names the item opened
            // below to preload document values.
            this.DocumentTemplateId = t.GetValueAsInt64(0, "DocumentType_Template_Document_ID");
            this.DocumentTemplateName = t.GetValueAsString(0, "DocumentTemplate_DocumentName");
            this.PrivateDimensionId = t.GetValueAsInt64(0, "DocumentTemplate_Private_Dimension_ID");
            this.AssignedToPersonnel = new PlaceholderConfigurableField(t.GetValueAsString(0, "DocumentTemplate_Personnel"), t.GetValueAsInt64(0, "DocumentTemplate_Personnel_ID"));
            this.Replacements = t.GetValueAsString(0, "DocumentTemplate_Replacements");
            this.PriorityId = t.GetValueAsInt64(0, "DocumentTemplate_Priority_Dimension_ID");
            this.FlagId = t.GetValueAsInt64(0, "DocumentTemplate_Flag_Dimension_ID");

            // Next table: Links to other items.
            t = templates[1];
            this.DocumentLinkTemplate = new List<DocumentLinkTemplate>();
            // One link per relation row; no rows give an empty list.
            for (int i = 0; i <= t.RowCount - 1; i++)
            {
                this.DocumentLinkTemplate.Add(new DocumentLinkTemplate(Convert.ToInt64(t.GetValue(i, "ItemAdditionalRelation_Related_Item_ID"))));
            }

            // Next table: Security Settings
            t = templates[2];
            this.DocumentSecuritySettings = new List<DocumentSecuritySettings>();
            for (int i = 0; i <= t.RowCount - 1; i++)
            {
                Dictionary<string, string> values = new Dictionary<string, string>();
                for (int j = 0; j <= t.Columns.Count - 1; j++)
                {
                    string columnName = t.Columns.get_Column(j).Name;
                    // These three id columns are stored as empty strings and every other column as
                    // the text of its value, so each settings entry has one key per column.
                    if (columnName == "ItemSecuritySetting_ID" || columnName == "ItemSecuritySetting_BOID" || columnName == "ItemSecuritySetting_Related_Item_ID")
                    {
                        values.Add(columnName, string.Empty);
                    }
                    else
                    {
                        values.Add(columnName, t.GetValue(i, columnName).ToString());
                    }
                }

                this.DocumentSecuritySettings.Add(new DocumentSecuritySettings(values));
            }

            // Preload values from the document. We're lucky that all fields are already set as fields of the item.
            this.DocumentBusinessItem = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(this.DocumentTemplateId,
                BusinessItem.OpenStyle.OpenReadOnly, OblaTec.BW2Browser.Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos[Constants.DocumentManagement.Objects.Document.Guid]);
            // Values are converted from the opened template document's properties, while the item
            // itself stays referenced by DocumentBusinessItem.
            this.DocumentSize = Convert.ToInt32(this.DocumentBusinessItem.Properties["Document_Size"].Value);
            this.DocumentSubject = Convert.ToString(this.DocumentBusinessItem.Properties["Document_Subject"].Value);
            this.DocumentTypeId = Convert.ToInt64(this.DocumentBusinessItem.Properties["Document_DocumentType_ID"].Value);
            this.LanguageId = Convert.ToInt64(this.DocumentBusinessItem.Properties["Document_Language_Dimension_ID"].Value);
            this.AutoSaveVersion = Convert.ToBoolean(this.DocumentBusinessItem.Properties["Document_Versions_AutoSave"].Value);
            this.WordAutomationConfigurationXml = Convert.ToString(this.DocumentBusinessItem.Properties["Document_WordAutomationConfigurationXML"].Value);
            this.SerialLetterStatusDimensionId = Convert.ToInt64(this.DocumentBusinessItem.Properties["Document_SerialLetter_Status_Dimension_ID"].Value);
        }

        /// <summary>
        /// Three selects keyed by the template id: the relation query matches rows whose owning
        /// item is the template, and the security query rows whose related item is the template.
        /// </summary>
        private Table[] GetDataByTemplate(long templateID)
        {
            string[] selects = new string[3];
            selects[0] = string.Concat("SELECT ta.*, tdt.* FROM terpDocumentsTemplates ta INNER JOIN terpDocumentTypes tdt ON ta.DocumentTemplate_DocumentType_ID=tdt.DocumentType_ID WHERE ta.DocumentTemplate_ID=", templateID);
            selects[1] = string.Concat("SELECT ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=", templateID);
            selects[2] = string.Concat("SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Related_Item_ID=", templateID);
            return OblaTec.BW2Browser.Portal.CurrentInstance.GetTables(selects);
        }

        public void Dispose()
        {
            // Does nothing when Init never opened the item or it is already closed.
            if (this.DocumentBusinessItem != null && !this.DocumentBusinessItem.IsClosed)
            {
                this.DocumentBusinessItem.Close();
            }
        }
    }

    public class DocumentLinkTemplate
    {
        public long RelatedItemID { get; private set; }

        public DocumentLinkTemplate(long relatedItemID)
        {
            this.RelatedItemID = relatedItemID;
        }
    }

    public class DocumentSecuritySettings
    {
        public Dictionary<string, string> Values { get; private set; }

        public DocumentSecuritySettings(Dictionary<string, string> values)
        {
            // A new dictionary is built from the given one, so later changes to the caller's
            // dictionary do not reach this instance.
            this.Values = new Dictionary<string, string>(values);
        }
    }
}
