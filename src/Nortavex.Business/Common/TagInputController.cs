/*
 * Binds a named tag-input control on a business item's form to a list of typed data records, one
 * record per tag. The constructor looks the control up on the owner's host. If the owner is closed
 * or no matching control exists, the field stays null and loading or reading data does nothing.
 * Host events enter through OnControlEvent. Typed text starts a subclass search, and the results
 * arrive later through EndSearch and become suggested tags. The class also rejects duplicates,
 * turns browse placeholder tags into a multi-select dialog, and opens items on double-click. Each
 * tag carries its record's assignment id in custom data, so the id survives a SetInputData and
 * GetInputData round trip.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public abstract class TagInputController<TInputData>
        where TInputData : TagInputData, new()
    {
        /// <summary>
        /// These are the custom-data keys on each tag. The assignment id is kept for the round trip
        /// back to a record. A browse guid marks a placeholder tag that opens a browse dialog
        /// instead of being added.
        /// </summary>
        protected const string TagCustomDataAssignmentUniqueId = "AssignmentUniqueId";
        protected const string TagCustomDataBrowseGuid = "BrowseGuid";

        protected readonly Portal portal;

        protected readonly BusinessItem owner;

        /// <summary>
        /// Null when the owner was closed or the named control is not a TagInputControl.
        /// GetInputData and SetInputData check for this; the other members assume it is set.
        /// </summary>
        public readonly TagInputControl tagInputControl;

        public TagInputController(BusinessItem owner, string controlName)
        {
            this.owner = owner;
            portal = owner.Portal;
            ControlName = controlName;
            if (owner is not null && !owner.IsClosed)
            {
                tagInputControl = owner.Host?[controlName] as TagInputControl;
            }
        }

        /// <summary>
        /// A search that returns fewer results than this hides the browse-for-more entry.
        /// </summary>
        public virtual int SearchMaxMatches => 10;

        public string ControlName { get; }

        /// <summary>
        /// Converts each current tag through ToInputData into a new list. Without a control, it
        /// returns an empty array.
        /// </summary>
        public IReadOnlyList<TInputData> GetInputData()
        {
            return tagInputControl is null
                ? Array.Empty<TInputData>()
                : tagInputControl.Tags.Select(x => ToInputData(x)).ToList();
        }

        public void SetInputData(IEnumerable<TInputData> collection)
        {
            if (tagInputControl is null)
            {
                return;
            }

            try
            {
                // The existing tags are replaced while modification is suspended. Modified is then
                // cleared so freshly loaded data reads as unchanged. The finally resumes the
                // control even if building a tag throws.
                tagInputControl.SuspendModify();
                tagInputControl.Tags.Clear();
                foreach (TInputData inputData in collection)
                {
                    tagInputControl.AddTag(CreateTagInput(inputData));
                }
                tagInputControl.Modified = false;
            }
            finally
            {
                tagInputControl.ResumeModify(true);
            }
        }

        /// <summary>
        /// BeginSearch receives the text-change event. EndSearch is called from OnDataAvailable
        /// when the matching data event arrives, and must return the found records.
        /// </summary>
        protected abstract void BeginSearch(TagInputControl.TextChanged textChanged);
        protected abstract IReadOnlyList<TInputData> EndSearch(TagInputControl.AsyncDataAvailable asyncDataAvailable);

        /// <summary>
        /// Reverses CreateTagInput. The assignment id comes back from custom data, or Empty if it
        /// is missing.
        /// </summary>
        protected virtual TInputData ToInputData(TagInput tagInput)
        {
            return new TInputData
            {
                AssignmentUniqueId = GetUniqueIdFromCustomData(tagInput, TagCustomDataAssignmentUniqueId),
                ItemUniqueId = tagInput.ItemUniqueId,
                Text = tagInput.Text,
                IconKey = tagInput.IconKey
            };
        }

        public void OnControlEvent(Control sender, ControlEventArg args)
        {
            // The host can pass events for other controls; those are ignored here.
            if (sender != tagInputControl)
            {
                return;
            }

            switch (args)
            {
                case TagInputControl.TextChanged textChanged:
                    BeginSearch(textChanged);
                    break;
                case TagInputControl.BrowseForMore browseForMore:
                    BrowseForMore(browseForMore);
                    break;
                case TagInputControl.TagAdding tagAdding:
                    // A duplicate is cancelled first, but OnTagAdding still runs afterwards. The
                    // base version also cancels browse placeholders and opens the dialog.
                    if (!CanAddTag(tagAdding.Tag))
                    {
                        tagAdding.Cancel = true;
                    }
                    OnTagAdding(tagAdding);
                    break;
                case TagInputControl.AsyncDataAvailable asyncDataAvailable:
                    OnDataAvailable(asyncDataAvailable);
                    break;
                case TagInputControl.TagDoubleClicked tagDbClicked:
                    if (tagDbClicked.Tag.CanOpen)
                    {
                        // Items open read-only when the owner is read-only, and in the default
                        // style otherwise.
                        switch (owner.ReadOnly)
                        {
                            case true:
                                owner.OpenItem(tagDbClicked.Tag.ItemID, tagDbClicked.Tag.ItemBOID, BusinessItem.OpenStyle.OpenReadOnly).Show();
                                break;
                            case false:
                                owner.OpenItem(tagDbClicked.Tag.ItemID, tagDbClicked.Tag.ItemBOID).Show();
                                break;
                        }
                    }
                    break;
            }
        }

        protected virtual void OnTagAdding(TagInputControl.TagAdding tagAdding)
        {
            // Only tags built by CreateBrowseTagInput carry a browse guid. Other tags return here
            // and are added unless already cancelled.
            string browseGuid = tagAdding.Tag.get_CustomString(TagCustomDataBrowseGuid);
            if (string.IsNullOrEmpty(browseGuid))
            {
                return;
            }

            tagAdding.Cancel = true;
            AddSelectedItems(browseGuid);
        }

        protected virtual bool CanAddTag(TagInput tag)
        {
            // Duplicates are found by ItemUniqueId through TagExists. The user sees the
            // "DuplicatedTagInput" information message.
            if (TagExists(tag))
            {
                owner.ShowInformation("DuplicatedTagInput");
                return false;
            }            
            return true;
        }

        protected virtual bool TagExists(TagInput tag)
        {
            return tagInputControl.Tags.Any(x => x.ItemUniqueId == tag.ItemUniqueId);
        }

        protected void AddSelectedItems(string browseGuid)
        {
            // Starts as Cancel and is passed by ref, so it ends up holding the button the dialog
            // reports.
            MessageBoxButton messageBoxButton = MessageBoxButton.Cancel;
            long[] webIds = owner.BrowseMultiSelect(browseGuid, string.Empty, string.Empty, ref messageBoxButton);
            // This also returns when nothing was picked. A null array also returns, whatever the
            // button.
            if (messageBoxButton == MessageBoxButton.Cancel || webIds is null || !webIds.Any())
            {
                return;
            }

            try
            {
                tagInputControl.SuspendModify();
                foreach (long webId in webIds)
                {
                    if (webId == 0)
                    {
                        continue;
                    }
                    // Only the item id is filled in, so these tags carry no assignment id.
                    TagInput tagInput = CreateTagInput(new TInputData()
                    {
                        ItemUniqueId = new ItemUniqueId(webId, portal.GetItemBOID(webId))
                    });
                    // Each picked item is checked against the tags already added, including
                    // earlier ones from the same selection. A duplicate shows the message once per
                    // item and is skipped.
                    if (CanAddTag(tagInput))
                    {
                        tagInputControl.AddTag(tagInput);
                    }
                }
            }
            finally
            {
                tagInputControl.ResumeModify();
            }
        }

        protected virtual TagInput CreateTagInput(TInputData inputData)
        {
            var result = new TagInput
            {
                ItemID = inputData.ItemUniqueId.Id,
                ItemBOID = inputData.ItemUniqueId.Boid
            };

            // A tag with an empty id keeps the ids but gets no text or icon.
            if (!inputData.ItemUniqueId.IsEmpty)
            {
                result.Text = portal.Cache.GetItemTextMedium(inputData.ItemUniqueId.Id).Trim();
                result.IconKey = portal.ConfigurationInfo.BusinessObjectInfos[inputData.ItemUniqueId.Boid].PictureKey;
            }
            result.set_CustomData(TagCustomDataAssignmentUniqueId, inputData.AssignmentUniqueId);
            return result;
        }

        /// <summary>
        /// Builds a placeholder tag for a business object or group guid, taking its caption and
        /// icon from whichever configuration entry exists. An unknown guid still yields a tag that
        /// carries the guid, but with no text. Adding such a tag triggers the browse path in
        /// OnTagAdding.
        /// </summary>
        protected TagInput CreateBrowseTagInput(string browseGuid)
        {
            var tagInput = new TagInput();
            if (portal.ConfigurationInfo.BusinessObjectInfos.Exists(browseGuid))
            {
                BusinessObjectInfo businessInfo = portal.ConfigurationInfo.BusinessObjectInfos[browseGuid];
                tagInput.IconKey = businessInfo.PictureKey;
                tagInput.Text = businessInfo.CurrentCaption;
            }
            else if (portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(browseGuid))
            {
                BusinessObjectGroupInfo groupInfo = portal.ConfigurationInfo.BusinessObjectGroupInfos[browseGuid];
                tagInput.IconKey = groupInfo.PictureKey;
                tagInput.Text = groupInfo.CurrentCaption;
            }
            tagInput.set_CustomString(TagCustomDataBrowseGuid, browseGuid);
            return tagInput;
        }

        /// <summary>
        /// Unlike AddSelectedItems, this ignores the pressed button and checks only for a non-empty
        /// result. It then passes the ids to the control.
        /// </summary>
        private void BrowseForMore(TagInputControl.BrowseForMore browseForMore)
        {
            MessageBoxButton messageBoxButton = MessageBoxButton.Cancel;
            long[] webIds = owner.BrowseMultiSelect(browseForMore.SupportedObjectGUID, string.Empty, string.Empty, ref messageBoxButton);
            if (webIds is not null && webIds.Any())
            {
                tagInputControl.AddTagsFromIDs(webIds);
            }
        }        

        /// <summary>
        /// A hook for subclasses to add extra entries when no auto-selection took place. The base
        /// version adds nothing.
        /// </summary>
        protected virtual void AddToSearchResults(TagInputControl.TextChanged tagInputControlTextChanged)
        {

        }

        private void OnDataAvailable(TagInputControl.AsyncDataAvailable asyncDataAvailable)
        {
            IReadOnlyList<TInputData> searchItems = EndSearch(asyncDataAvailable);
            // The original text-change event travels with the data event, so results are attached
            // to the request that started the search.
            TagInputControl.TextChanged textChanged = asyncDataAvailable.Event;
            if (searchItems.Count > 0)
            {
                textChanged.ResultsCount = searchItems.Count;
                // With SearchMaxMatches at 10, 4 results hide browse-for-more, while 10 results
                // keep it, since more matches may exist.
                if (searchItems.Count < SearchMaxMatches)
                {
                    textChanged.ShowBrowseForMore = false;
                }
                foreach (TInputData inputData in searchItems)
                {
                    textChanged.Tags.Add(CreateTagInput(inputData));
                }
            }

            // When tags exist and auto-select was requested, the event is marked handled and
            // resolved as is. Otherwise auto-select is cleared, the subclass hook may add entries,
            // and then the event is resolved. The event is resolved on both paths.
            if (textChanged.Tags.Count > 0 && textChanged.AutoSelect)
            {
                textChanged.Handled = true;
                textChanged.Resolve();
            }
            else
            {
                textChanged.AutoSelect = false;
                AddToSearchResults(textChanged);
                textChanged.Resolve();
            }
        }

        protected static ItemUniqueId GetUniqueIdFromCustomData(TagInput tagInput, string key)
        {
            // Returns Empty when the key is missing or holds a value of another type.
            return tagInput.get_CustomData(key) is ItemUniqueId assignmentUniqueId
                ? assignmentUniqueId
                : ItemUniqueId.Empty;
        }
    }
}
