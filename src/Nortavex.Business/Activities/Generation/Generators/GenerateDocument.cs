/*
 * Creates one document business item from a document template for one generation state, queuing
 * every write into the caller's DBScript. Placeholder data is loaded only when the subject, name
 * or assigned personnel holds a "[{" marker, and it feeds a placeholder service that resolves
 * those properties. After saving, the template's file is copied onto the new document and links
 * are created to each related ID. Custom security relations are written when the template uses the
 * custom security dimension. The result carries the new GUID.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Documents;

using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Documents;
using OblaTec.BusinessSuite;

using DocumentTemplate = Nortavex.Business.Activities.Generation.Templates.DocumentTemplate;
namespace Nortavex.Business.Activities.Generation.Generators
{
	public class GenerateDocument
	{
		public GenerationResult CreateDocument(DocumentGenerationState generationState, DocumentTemplate template, DBScript dbs)
		{
			var bi = (DocumentBase)Portal.CurrentInstance.CreateItem(Constants.DocumentManagement.Objects.Document.Guid, false);
			var replacements = new Dictionary<string, object>();
			// Without placeholders the map stays empty, but the service is still initialized with
			// it.
			if (NeedReplacementData(template, bi))
			{
				replacements = LoadReplacementData(template, bi, generationState);
			}

			IPlaceholderService placeholderService = new PlaceholderService();

			// Replacement values are formatted with the invariant culture, whatever the current
			// thread culture is.
			placeholderService.Init(replacements, CultureInfo.InvariantCulture);
		
			SetDocumentProperties(bi, generationState, template, placeholderService);

			// The item is saved into the script first because the file copy, links and security
			// relations below refer to its GUID or UniqueId.
			bi.SaveAndCloseToDBScript(dbs, false);

			// Use existing document as template
			Portal.CurrentInstance.FileServer.CopyDBFile(template.DocumentBusinessItem.GUID, bi.GUID, false, dbs);
			var documentId = new ResolveID(bi.UniqueId, true);

			var targetIds = new List<long>();
			// Zero means no ID, so only non-zero IDs become link targets; for example, an account
			// target with contact 0 and personnel 0 links only the project and the account.
			if (Convert.ToInt64(generationState.ProjectId) != 0)
			{
				targetIds.Add(generationState.ProjectId);
			}
			if (generationState.AccountId != 0)
			{
				targetIds.Add(generationState.AccountId);
			}
			if (generationState.AccountContactId != 0)
			{
				targetIds.Add(generationState.AccountContactId);
			}
			if (generationState.PersonnelId != 0)
			{
				targetIds.Add(generationState.PersonnelId);
			}
			// The assigned personnel value resolved through placeholders goes through the cache
			// lookup; a result of 0 adds no link.
			var mailToPersonnel = Portal.CurrentInstance.Cache.GetItemID(template.AssignedToPersonnel.GetValue(placeholderService), "[{Personnel_CompanySite_ID}]");
			if (mailToPersonnel != 0)
			{
				targetIds.Add(mailToPersonnel);
			}

			// Template-listed related items are always added, without the zero check used above.
			foreach (var documentLinkTemplate in template.DocumentLinkTemplate)
			{
				targetIds.Add(Convert.ToInt64(documentLinkTemplate.RelatedItemID));
			}

			var documentService = ContainerFactory.GetItem<IDocumentService>();
			foreach (var targetId in targetIds)
			{
				// Each ID is narrowed to int for CreateLink; an ID above int.MaxValue would wrap
				// in the default unchecked context.
				var itemId = (int)targetId;
				documentService.CreateLink(dbs, itemId, documentId);
			}

			// Security relations are written only when the private dimension equals the custom
			// document security dimension; otherwise none are written here.
			if (template.PrivateDimensionId == Portal.CurrentInstance.GetItemIDbyGUID(Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Guid))
			{
				foreach (var setting in template.DocumentSecuritySettings)
				{
					// One relation item is created per security setting.
					var selectedSecurity = Portal.CurrentInstance.CreateItem(Constants.DocumentManagement.Objects.DocumentSecurityRelation.Guid, true);
					foreach (var assignAccessInDocumentValue in setting.Values)
					{
						var key = assignAccessInDocumentValue.Key;
						// ID and BOID values are not copied, and the related item points at the
						// new document instead of the stored value; every other key is copied as
						// stored.
						switch (key)
						{
							case "ItemSecuritySetting_ID":
							case "ItemSecuritySetting_BOID":
								break;
							case "ItemSecuritySetting_Related_Item_ID":
								selectedSecurity.Properties[key].Value = new ResolveID(bi.UniqueId, true);
								break;
							default:
								selectedSecurity.Properties[key].Value = assignAccessInDocumentValue.Value;
								break;
						}
					}
					selectedSecurity.SaveAndCloseToDBScript(dbs, false);
				}
			}

			var result = new GenerationResult(bi.GUID);
			// Detached serial-letter documents are also listed in DetachedSerialLetterGuids.
			if (template.SerialLetterStatusDimensionId == DocumentBase.SerialLetterStatus.ID.Detached)
			{
				result.DetachedSerialLetterGuids.Add(bi.GUID);
			}
			return result;
		}

		protected virtual bool NeedReplacementData(DocumentTemplate template, BusinessItem bi)
		{
			// Only these three texts are scanned; if none has a placeholder, the data loading is
			// skipped.
			return ContainsPlaceholder(template.DocumentSubject) || ContainsPlaceholder(template.DocumentTemplateName) || ContainsPlaceholder(template.AssignedToPersonnel.Placeholder);
		}

		protected bool ContainsPlaceholder(string txt)
		{
			// Any "[{" counts, so "A [{X}]" is true and "A" is false; null or empty text is false.
			return !string.IsNullOrEmpty(txt) &&
			       txt.IndexOf("[{") > -1;
		}

		protected virtual Dictionary<string, object> LoadReplacementData(DocumentTemplate template, BusinessItem bi, DocumentGenerationState generationState)
		{
			var documentData = new BusinessSuiteBase.DocumentInfo
			{
				Edit = false,
				BItem = bi
			};
			BusinessSuiteBase.FillDocumentInfos(documentData, template.Replacements, template.LanguageId);

			var document = new Dictionary<string, object>();
			if (documentData.Table != null)
			{
				// Only row 0 is read, mapping each column name to its first-row value; a repeated
				// column name would make Add throw.
				for (var i = 0; i <= documentData.Table.Columns.Count - 1; i++)
				{
					document.Add(documentData.Table.Columns.get_Column(i).Name, documentData.Table.GetValue(0, i));
				}
			}

			BusinessItem properties = null;
			try
			{
				// The item is closed in the finally block even if reading its properties fails.
				properties = Portal.CurrentInstance.OpenItem(generationState.Id, BusinessItem.OpenStyle.Normal, null);

				foreach (var item in properties.Properties.GetProperties())
				{
					// A property name that matches a column name already added from the document
					// info table is skipped, so the document value wins, as in GenerateActivity.
					if (!document.ContainsKey(item.Name))
					{
						document.Add(item.Name, item.Value);
					}
				}
			}
			finally
			{
				if (!BusinessItem.IsNullOrClosed(properties))
				{
					properties.Close();
				}
			}

			return document;

		}

		protected virtual void SetDocumentProperties(BusinessItem bi, DocumentGenerationState generationState, DocumentTemplate template, IPlaceholderService placeholderService)
		{
			bi.Properties["Document_Item_ID"].Value = generationState.Id;
			bi.Properties["Document_Campaign_Activity_ID"].Value = template.TemplateId;

			// The resolved name is treated as a file name: "Offer.docx" gives name "Offer" and
			// type ".docx", and a name without an extension gives type "".
			var file = new FileInfo(placeholderService.ReplaceAsString(template.DocumentTemplateName));

			var name = file.Name.Substring(0, file.Name.Length - file.Extension.Length);
			var type = file.Extension;

			bi.Properties["Document_Name"].Value = name;
			bi.Properties["Document_Type"].Value = type;
			bi.Properties["Document_Size"].Value = template.DocumentSize;
			bi.Properties["Document_Subject"].Value = placeholderService.ReplaceAsString(template.DocumentSubject);
			bi.Properties["Document_Private_Dimension_ID"].Value = template.PrivateDimensionId;
			bi.Properties["Document_DocumentType_ID"].Value = template.DocumentTypeId;
			bi.Properties["Document_Language_Dimension_ID"].Value = template.LanguageId;
			bi.Properties["Document_Personnel_ID"].Value = template.AssignedToPersonnel.GetValue(placeholderService);
			bi.Properties["Document_IsAttachment"].Value = false;
			bi.Properties["Document_Versions_AutoSave"].Value = template.AutoSaveVersion;
			bi.Properties["Document_Version"].Value = "0.0.0.0";

			bi.Properties["Document_Priority_Dimension_ID"].Value = template.PriorityId;
			bi.Properties["Document_Flag_Dimension_ID"].Value = template.FlagId;

			bi.Properties["Document_ProjectAccount_ID"].Value = generationState.ProjectAccountId;

			// Notifications are suppressed while these three values are set and restored in
			// finally; an exception is only logged, so the remaining assignments are skipped and
			// the caller still saves the item.
			try
			{
				bi.SuppressPropertyChanged = true;
				bi.Properties["Document_WordAutomationConfigurationXML"].Value = template.WordAutomationConfigurationXml;
				bi.Properties["Document_SerialLetter_Data"].Value = null;
				bi.Properties["Document_SerialLetter_Status_Dimension_ID"].Value = template.SerialLetterStatusDimensionId;
			}
			catch (Exception ex)
			{
				Portal.CurrentInstance.Trace.Log(ex, this);
			}
			finally
			{
				bi.SuppressPropertyChanged = false;
			}
		}
	}
}
