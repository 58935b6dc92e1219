/*
 * Wraps one prime document from the portal API as an editable business item and runs document
 * operations against that API. The constructor builds a BusinessItem whose properties mirror the
 * configured properties of the document business object. LoadDocument then fetches the document
 * once and copies its fields into those properties. The string, bool and dimension getters read
 * the item, while Type, Guid, filename, deletion and checkout getters read the cached response.
 * Security items live in a local list that each security change rewrites and sends to the server
 * whole, tags are read from the server and sent back as a full set, and commands are created after
 * loading and then cached.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite.Common;
using Nortavex.Business;
using static Nortavex.Business.Constants.DocumentManagement;
using Nortavex.Business.CRM.Documents;
using Nortavex.CPortalIntegration.DocumentManagement.Commands;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Objects = Nortavex.Business.Constants.DocumentManagement.Objects;
using Word = OblaTec.BW2Browser.Tools.OfficeIntegration.Word;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public class DocumentModel
    {
        private readonly ICPortalConnection connection;
        private readonly Portal portal;
        private readonly DocumentModelCommandsFactory commandsFactory;
        /// <summary>
        /// Resolved from the container on first use, which happens only in
        /// RefreshSerialLetterDataInternal.
        /// </summary>
        private readonly Lazy<ISerialLetterDocumentService> serialLetterDocumentService = new Lazy<ISerialLetterDocumentService>(
            () => ContainerFactory.GetItem<ISerialLetterDocumentService>());

        /// <summary>
        /// Built on demand by UniqueId; a zero Id marks it as not yet built.
        /// </summary>
        private ItemUniqueId uniqueId;

        /// <summary>
        /// Null until LoadDocument completes, so every getter and method that reads it needs the
        /// document loaded first.
        /// </summary>
        private GetPrimeDocumentResponse document;
        /// <summary>
        /// Local copy of the document's security items, filled by LoadDocument and replaced after
        /// each security update that replaces it; null before loading.
        /// </summary>
        private List<DocumentSecurityItem> securityItems;

        /// <summary>
        /// Runtime-only boolean property added after the configured ones; LoadDocument does not set
        /// it.
        /// </summary>
        internal readonly BusinessProperty EditSecurityItemProperty;

        /// <summary>
        /// Empty until LoadDocumentWithCommands fills it; its length doubles as the check for
        /// whether commands were already created.
        /// </summary>
        private BaseCommand[] commands = Array.Empty<BaseCommand>();

        public DocumentModel(Portal portal, long id)
            : base()
        {
            this.portal = portal;
            Id = id;

            commandsFactory = new DocumentModelCommandsFactory(portal);

            // The item starts without properties and is filled below from the configured property
            // infos of BusinessObjectGuid, so every property name that LoadDocument and the
            // getters use must exist in that configuration.
            BusinessItem = portal.CreateItem(
                "a2afab7c-797d-4741-8a90-f8db5eb1582e");
            // The user setting is keyed by the document business object GUID and read at once, so
            // it is populated when the constructor returns.
            UserSetting = this.portal.User.GetSetting(BusinessObjectGuid);
            UserSetting.Read();

            var bo = portal.ConfigurationInfo.BusinessObjectInfos[BusinessObjectGuid];

            foreach (var pi in bo.PropertyInfos)
            {
                // Each configured property is recreated with its own name and data type, while the
                // remaining arguments are the same for all of them; the browse GUID is copied only
                // when one is set.
                var bp = BusinessItem.Properties.Add(
                    Name: pi.Name,
                    DataType: pi.DataType,
                    ListStrict: true,
                    ContentType: OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal,
                    MaxLength: 0);
                if (!string.IsNullOrEmpty(pi.BrowseGUID))
                {
                    bp.BrowseGUID = pi.BrowseGUID;
                }
            }

            BusinessItem.SetCurrentCaption(bo.CurrentCaption);

            EditSecurityItemProperty = BusinessItem.Properties.Add(
                "Runtime_Edit_SecurityItem_Bit",
                BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,
                true);

            // The Client of this connection serves every server call in this class.
            connection = ContainerFactory.GetItem<ICPortalConnection>();
        }

        public static string BusinessObjectGuid => Objects.Document.Guid;

        public long Id { get; }

        public ItemUniqueId UniqueId
        {
            get
            {
                // Reads the document Guid, so the first access needs LoadDocument done; later
                // accesses return the stored value.
                if (uniqueId.Id == 0)
                {
                    uniqueId = new ItemUniqueId(Id, Objects.Document.Id, Guid.ToString());
                }

                return uniqueId;
            }
        }

        public IUserSetting UserSetting { get; }

        public BusinessItem BusinessItem { get; private set; }

        public bool HasCustomSecurity
        {
            // True only when the private dimension equals the custom security dimension, the same
            // test that SecurityItems applies.
            get => GetLong("Document_Private_Dimension_ID") == Dimensions.DocumentSecurityCustom.Id;
        }

        public string Name => GetString("Document_Name");

        public string Subject => GetString("Document_Subject");

        public string Description => GetString("Document_Description");

        public bool VersionsAutoSave => GetBool("Document_Versions_AutoSave");

        public bool IsInvalid => GetBool("Document_Archive");

        public bool IsWebActive => GetBool("Document_Web_Active");

        public int PriorityDimensionId => GetInt32("Document_Priority_Dimension_ID");

        public int PrivateDimensionId => GetInt32("Document_Private_Dimension_ID");

        public int LanguageDimensionId => GetInt32("Document_Language_Dimension_ID");

        public int FlagDimensionId => GetInt32("Document_Flag_Dimension_ID");

        /// <summary>
        /// This and several getters below read the loaded response, not the business item, so edits
        /// through InvokeChangeProperty don't change them, unlike Name or Subject.
        /// </summary>
        public string Type => document.Type;

        public Guid Guid => document.Guid;

        public byte[] Hashcode => document.Hashcode;

        public string DocumentVersion => GetString("Document_Version");

        /// <summary>
        /// Name and extension are joined and passed through CleanFilename for display, while
        /// Filename keeps them raw; name "Offer" with type ".docx" joins to "Offer.docx".
        /// </summary>
        public string DisplayFilename => StringFunctions.CleanFilename(document.Name + document.Type);
        
        public string Filename => document.Name + document.Type;

        /// <summary>
        /// A missing archive flag counts as not archived.
        /// </summary>
        public bool IsArchived => document.IsArchived ?? false;

        public bool IsAttachment => document.IsAttachment;

        /// <summary>
        /// Deleted means a deleting user is recorded; when none is, DeletedByUserId below returns
        /// 0.
        /// </summary>
        public bool IsDeleted => document.DeletedByUserId.HasValue;

        public string Revision => document.Revision;

        public DateTime? DeleteDate => document.DateOfDeletion;

        public long DeletedByUserId => document.DeletedByUserId ?? 0;

        public int CheckedOutUserId => document.CheckOutUserId ?? 0;

        public SerialLetterStatus SerialLetterStatus => document.SerialLetterStatus;

        public DocumentOperations Operations => document.Operations;

        /// <summary>
        /// When the private dimension is not the custom one, the getter empties the stored list
        /// itself, not a copy, so the items stay gone for later reads even if the dimension is set
        /// back to custom. The live list is returned, typed as read-only.
        /// </summary>
        public IReadOnlyList<DocumentSecurityItem> SecurityItems
        {
            get
            {
                if (PrivateDimensionId != Dimensions.DocumentSecurityCustom.Id)
                {
                    securityItems.Clear();
                }

                return securityItems;
            }
        }

        public long OwnerUserId => document.OwnerUserId ?? 0;

        public async Task LoadDocument()
        {
            // Loads at most once per instance; later calls return at once without refreshing from
            // the server.
            if (document != null)
            {
                return;
            }

            // Id is narrowed to int for the request, as in every other call here.
            var response = await connection.Client.ApiV1PrimeDocumentGetPrimeDocumentAsync((int)Id).ConfigureAwait(false);

            document = response;

            // Both the document and the generic item id/BOID pairs are set, through ManagedValue
            // rather than the Value used for the other fields.
            BusinessItem.Properties["Document_ID"].ManagedValue = document.Id;
            BusinessItem.Properties["Item_ID"].ManagedValue = document.Id;
            BusinessItem.Properties["Document_BOID"].ManagedValue = Objects.Document.Id;
            BusinessItem.Properties["Item_BOID"].ManagedValue = Objects.Document.Id;
            BusinessItem.Properties["Document_Name"].Value = document.Name;
            BusinessItem.Properties["Document_Type"].Value = document.Type;
            BusinessItem.Properties["Document_Subject"].Value = document.Subject;
            BusinessItem.Properties["Document_Description"].Value = document.Description;
            BusinessItem.Properties["Document_Version"].Value = document.DocumentVersion;
            BusinessItem.Properties["Document_Size"].Value = document.SizeInBytes;
            BusinessItem.Properties["Document_Flag_Dimension_ID"].Value = document.FlagDimensionId;
            BusinessItem.Properties["Document_Priority_Dimension_ID"].Value = document.PriorityDimensionId;
            BusinessItem.Properties["Document_Private_Dimension_ID"].Value = document.PrivateDimensionId;
            BusinessItem.Properties["Document_Language_Dimension_ID"].Value = document.LanguageDimensionId;
            BusinessItem.Properties["Document_Archive"].Value = document.IsInvalid;
            BusinessItem.Properties["Document_Versions_AutoSave"].Value = document.VersionsAutoSave;
            BusinessItem.Properties["Document_Personnel_ID"].Value = document.OwnerUserId;
            BusinessItem.Properties["Document_Lock_User_ID"].Value = document.CheckOutUserId;
            BusinessItem.Properties["Document_Lock_Date"].Value = document.CheckOutDate;
            BusinessItem.Properties["Document_Lock_Computer"].Value = document.CheckOutComputer;
            BusinessItem.Properties["Document_Revision"].Value = document.Revision;
            BusinessItem.Properties["Document_Creation_User_ID"].Value = document.CreatedByUserId;
            BusinessItem.Properties["Document_Creation_Date"].Value = document.CreationDate;
            BusinessItem.Properties["Document_Modification_User_ID"].Value = document.ModifiedByUserId;
            BusinessItem.Properties["Document_Modification_Date"].Value = document.ModificationDate;
            // The status enum is mapped to its dimension id; a status other than None, Automatic
            // or Manual is stored as 0.
            BusinessItem.Properties["Document_SerialLetter_Status_Dimension_ID"].Value =
                DocumentDimensionsHelper.GetSerialLetterStatusId(document.SerialLetterStatus);
            BusinessItem.Properties["Document_Web_Active"].Value = document.IsWebActive;
            BusinessItem.Properties["Document_IsAttachment"].Value = document.IsAttachment;

            // Copied into local items so they can be edited and sent back whole; a reply without
            // security items (sent only with Include.SecurityProfile) gives none. An unknown
            // TypeDimensionId makes GetSecurityItemType throw during the load.
            securityItems = (document.SecurityItems ?? Enumerable.Empty<SecurityItem>())
                .Select(item =>
                    new DocumentSecurityItem
                        {
                            Id = item.Id,
                            ItemId = item.ItemId,
                            Type = DocumentDimensionsHelper.GetSecurityItemType(item.TypeDimensionId),
                            CanDelete = item.CanDelete,
                            CanWrite = item.CanWrite,
                        })
                .ToList();

            // Name comes from the property just set and Type from the response, so name "Offer"
            // and type ".docx" append " : Offer.docx" to the object caption. The early return
            // above keeps this from being appended twice.
            BusinessItem.SetCurrentCaption(BusinessItem.GetCurrentCaption() + " : " + Name + Type);
        }

        public async Task LoadDocumentWithCommands(IModelHost modelHost)
        {
            // Commands are created once; if the factory yields none, later calls take this path
            // again, with LoadDocument returning early.
            if (commands.Length > 0)
            {
                return;
            }

            await LoadDocument().ConfigureAwait(false);

            // The factory receives this model, the API client and the host after loading, so it
            // can read document data.
            commands = commandsFactory.GetObjectActions(this, connection.Client, modelHost);
        }

        public async Task AddDocumentLinksAsync(long[] ids)
        {
            // An empty array sends nothing; RemoveDocumentLinksAsync has no such check and sends
            // its request regardless.
            if (ids.IsEmpty())
            {
                return;
            }

            // One relation request carries all ids, each narrowed to int.
            await connection.Client.ApiV1PrimeDocumentAddDocumentRelationAsync(
                new AddDocumentRelationCommand
                 {
                     DocumentId = (int)Id,
                     Items = ids.Select(c => new AddDocumentRelationDto
                        {
                            ItemId = (int)c,
                        }).ToList(),
                 }).ConfigureAwait(false);
        }

        public async Task RemoveDocumentLinksAsync(long[] ids)
        {
            await connection
                .Client
                .ApiV1PrimeDocumentRemoveDocumentRelationAsync(
                    new RemoveDocumentRelationCommand
                    {
                        DocumentId = (int)Id,
                        ItemIds = ids.Select(c => (int)c).ToList(),
                    }).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns whether the value was written; a read-only property is left unchanged. Only the
        /// business item changes, and nothing is sent to the server.
        /// </summary>
        public bool InvokeChangeProperty(string propName, object value)
        {
            if (!BusinessItem.Properties[propName].ReadOnly)
            {
                BusinessItem.Properties[propName].Value = value;
                return true;
            }

            return false;
        }

        public BaseCommand[] GetCommands()
        {
            return commands;
        }

        public IReadOnlyList<ActionInfo> GetObjectActions(IModelHost modelHost)
        {
            if (commands.Length == 0)
            {
                // Blocks the calling thread until the document and its commands are loaded.
                LoadDocumentWithCommands(modelHost).ConfigureAwait(false).GetAwaiter().GetResult();
            }

            return commandsFactory.GetObjectActions(commands);
        }

        public async Task<int> GetCommentCount()
        {
            // Uses the Id from the loaded response, so LoadDocument must have completed.
            var result = await connection
                .Client
                .ApiV1PrimeDocumentGetCommentCountAsync(document.Id);

            return result.Count;
        }

        private int GetInt32(string columnName)
        {
            return BusinessItem.Properties[columnName].ValueAsInt32;
        }

        private bool GetBool(string columnName)
        {
            return BusinessItem.Properties[columnName].ValueAsBoolean;
        }

        private string GetString(string columnName)
        {
            return BusinessItem.Properties[columnName].ValueAsString;
        }

        private long GetLong(string columnName)
        {
            return BusinessItem.Properties[columnName].ValueAsInt64;
        }

        public async Task RefreshSerialLetterDataInternal()
        {
            // The old data is cleared before the service call, so if the call fails the property
            // stays null instead of keeping the previous data.
            BusinessItem.Properties["Document_SerialLetter_Data"].ManagedValue = null;
            // The local checkout file name comes from the display filename and the document Guid,
            // both taken from the loaded response.
            var fileObject = new FileObject(portal, DisplayFilename, Guid.ToString());
            var serialLetterPropertyInfo = BusinessItem.Properties["Document_SerialLetter_Data"];
            var jsonResult = await serialLetterDocumentService.Value
                .GetCreatedDocumentInfosAsync(Id, fileObject.GetLocalCheckoutFileName()).ConfigureAwait(false);
            serialLetterPropertyInfo.ManagedValue = jsonResult;
        }

        public bool IsSerialLetter()
        {
            // A serial letter is a Word document with Automatic status; Manual status is the
            // detached case below.
            return IsWordDocument() && SerialLetterStatus == SerialLetterStatus.Automatic;
        }

        public bool IsSerialLetterDetached()
        {
            return IsWordDocument() && SerialLetterStatus == SerialLetterStatus.Manual;
        }

        private bool IsWordDocument()
        {
            // Needs Word installed and one of four extensions, compared case-insensitively:
            // ".DOCX" matches, while ".docm" or ".rtf" return false, as does an empty type.
            if (Word.Application.WordInstalled && !document.Type.IsEmpty() &&
                (string.Equals(document.Type, ".dot", StringComparison.InvariantCultureIgnoreCase) ||
                 string.Equals(document.Type, ".doc", StringComparison.InvariantCultureIgnoreCase) ||
                 string.Equals(document.Type, ".dotx", StringComparison.InvariantCultureIgnoreCase) ||
                 string.Equals(document.Type, ".docx", StringComparison.InvariantCultureIgnoreCase)))
            {
                return true;
            }

            return false;
        }

        public async Task<List<int>> GetDocumentTags()
        {
            // Reads tags through the document endpoint, while AddTagItem and DeleteTagItem read
            // them through the prime document endpoint.
            var result = await connection.Client.ApiV1DocumentGetDocumentTagsAsync(new GetDocumentTagsQuery { DocumentId = (int)Id }).ConfigureAwait(false);

            return result.Select(c => c.Id).ToList();
        }

        public async Task AddTagItem(int[] tagIds)
        {
            // Current tags are read fresh from the server and sent back with the new ones as one
            // complete set; current {1, 2} plus {2, 3} upserts {1, 2, 3}.
            var tags = await connection.Client.ApiV1PrimeDocumentGetTagsAsync((int)Id).ConfigureAwait(false);
            var ids = tags.Select(c => (int)c.Id);

            await connection.Client.ApiV1PrimeDocumentUpsertDocumentTagAsync(new UpsertDocumentTagCommand
            {
                DocumentId = (int)Id,
                TagIds = ids.Concat(tagIds).Distinct().ToList(),
            }).ConfigureAwait(false);
        }

        public async Task DeleteTagItem(int[] tagIds)
        {
            var tags = await connection.Client.ApiV1PrimeDocumentGetTagsAsync((int)Id).ConfigureAwait(false);
            // Keeps the current tags that are not listed, so current {1, 2, 3} minus {2} upserts
            // {1, 3}; listed ids that are not on the document have no effect.
            var ids = tags.Where(c => !tagIds.Any(d => d == c.Id)).Select(c => (int)c.Id).ToArray();

            await connection.Client.ApiV1PrimeDocumentUpsertDocumentTagAsync(new UpsertDocumentTagCommand
            {
                DocumentId = (int)Id,
                TagIds = ids,
            }).ConfigureAwait(false);
        }

        public async Task AddSecurityItems(IEnumerable<long> ids, long securityTypeId)
        {
            // Project security first links the document to those items; if that call fails, no
            // security change is sent.
            if (securityTypeId == Dimensions.DocumentProjectSecuritySetting.Id)
            {
                await AddDocumentLinksAsync(ids.ToArray()).ConfigureAwait(false);
            }

            // Ids already present by ItemId are skipped, so existing {5, 7} and new {7, 9} add
            // only 9. New items get the type for securityTypeId and leave other members at their
            // defaults; an unknown type id throws while the list is built, before the update is
            // sent.
            var newItems = ids
                .Where(c => !SecurityItems.Any(d => d.ItemId == c))
                .Select(id => new DocumentSecurityItem
                    {
                        ItemId = (int)id,
                        Type = DocumentDimensionsHelper.GetSecurityItemType(securityTypeId),
                    });
            var currentSettings = SecurityItems.Concat(newItems).ToList();

            // The full list is sent with the current private dimension; if that dimension isn't
            // custom, SecurityItems is empty here and only the new items are sent.
            await connection.Client.ApiV1PrimeDocumentUpdateDocumentSecurityAsync(
                new UpdateDocumentSecurityCommand
                   {
                        Id = (int)Id,
                        PrivateDimensionId = PrivateDimensionId,
                        SecurityItems = currentSettings,
                   }).ConfigureAwait(false);

            // Local state is replaced only after the server call returns.
            securityItems = currentSettings;
        }

        public async Task RemoveSecuritySettings(long deleteItemId)
        {
            // Every item with that ItemId is dropped; an id that matches none sends the list
            // unchanged.
            var currentSettings = SecurityItems
                .Where(c => c.ItemId != deleteItemId)
                .ToList();

            await connection.Client
                .ApiV1PrimeDocumentUpdateDocumentSecurityAsync(
                    new UpdateDocumentSecurityCommand
                        {
                            Id = (int)Id,
                            PrivateDimensionId = PrivateDimensionId,
                            SecurityItems = currentSettings,
                        }).ConfigureAwait(false);

            securityItems = currentSettings;
        }

        public async Task UpdateSecurityItem(long securityItemId, string propName, bool value)
        {
            // Looks up by ItemId, not by the security item's own Id; SingleOrDefault throws if two
            // items share that ItemId.
            var securityItem = SecurityItems.SingleOrDefault(c => c.ItemId == securityItemId);

            // Property names are matched case-insensitively; any other name throws before anything
            // is sent.
            if (propName.Equals("ItemSecuritySetting_CanWrite", StringComparison.InvariantCultureIgnoreCase))
            {
                securityItem.CanWrite = value;
            }
            else if (propName.Equals("ItemSecuritySetting_CanDelete", StringComparison.InvariantCultureIgnoreCase))
            {
                securityItem.CanDelete = value;
            }
            else
            {
                throw new InvalidOperationException($"Can not find editable {propName} property.");
            }

            // Sends the full current list; unlike the other security methods, this one does not
            // replace securityItems afterwards.
            await connection.Client.ApiV1PrimeDocumentUpdateDocumentSecurityAsync(
                new UpdateDocumentSecurityCommand
                    {
                        Id = (int)Id,
                        PrivateDimensionId = PrivateDimensionId,
                        SecurityItems = SecurityItems.ToList(),
                    }).ConfigureAwait(false);
        }
    }
}
