/*
 * AppointmentResourceTagInputController connects an appointment's resource list with a tag input
 * control. SetResources turns resource records into tags that take their text from the portal
 * cache and their icon from the object configuration. GetResources turns the current tags back
 * into records tied to the owning appointment. Typed text starts an asynchronous name-prefix query
 * against the resource table, EndSearch maps the returned rows to tags, and AddToSearchResults
 * appends a separator and browse entries after the matches.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using static OblaTec.BW2Browser.Controls.TagInputControl;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class AppointmentResourceTagInputController : TagInputController<TagInputData>
    {
        public AppointmentResourceTagInputController(Appointment activity, string controlName)
            : base(activity, controlName)
        {
        }

        public IReadOnlyList<AppointmentResource> GetResources()
        {
            // Each tag becomes a record built from its assignment id, the owner's unique id and
            // the resource id. EndSearch does not set an assignment id, so tags picked from search
            // carry that field's default.
            return GetInputData().Select(x => new AppointmentResource(x.AssignmentUniqueId, owner.UniqueId, x.ItemUniqueId)).ToList();
        }

        public void SetResources(IEnumerable<AppointmentResource> resources)
        {
            // Display text is the cached medium text with surrounding blanks trimmed, and the icon
            // is the picture key of the resource's business object.
            SetInputData(resources.Select(x => new TagInputData
            {
                ItemUniqueId = x.ResouceUniqueId,
                AssignmentUniqueId = x.UniqueId,
                Text = this.portal.Cache.GetItemTextMedium(x.ResouceUniqueId.Id).Trim(),
                IconKey = this.portal.ConfigurationInfo.BusinessObjectInfos[x.ResouceUniqueId.Boid].PictureKey
            }));
        }

        protected override void BeginSearch(TextChanged textChanged)
        {
            // Empty text issues no query.
            if (string.IsNullOrEmpty(textChanged.Text))
            {
                return;
            }

            // The typed text is escaped for LIKE and used as a prefix, so "Bea" matches names
            // starting with "Bea". TOP caps the row count at SearchMaxMatches, and only rows of
            // the resource object type are returned.
            var sql = $@"SELECT TOP {SearchMaxMatches} Resource_ID, Resource_Name
                FROM terpResources
                WHERE Resource_Name LIKE '{TextConverter.EscapeSqlLIKE(textChanged.Text, false, false, false)}%'
                AND Resource_BOID = {Constants.Activities.Objects.Resource.Id}";
            tagInputControl.AsyncGetTable(textChanged, sql);
        }

        protected override IReadOnlyList<TagInputData> EndSearch(AsyncDataAvailable asyncDataAvailable)
        {
            // Every row gets the same resource object id and icon. Only the id and name columns
            // are read.
            return asyncDataAvailable.Table.GetTableRows()
                .Select(r => new TagInputData
                    {
                        ItemUniqueId = new Nortavex.ObjectModel.ItemUniqueId(r.AsInt64("Resource_ID"), Constants.Activities.Objects.Resource.Id),
                        Text = r.AsString("Resource_Name"),
                        IconKey = this.portal.ConfigurationInfo.BusinessObjectInfos[Constants.Activities.Objects.Resource.Id].PictureKey
                    }
                ).ToList();
        }

        protected override void AddToSearchResults(TextChanged tagInputControlTextChanged)
        {
            base.AddToSearchResults(tagInputControlTextChanged);

            var searchResults = tagInputControlTextChanged.Tags;

            // The separator is added only when there are matches, so the browse entries never
            // follow an empty list with a separator line.
            if (searchResults.Count > 0)
            {
                searchResults.Add(TagInput.Separator);
            }

            foreach (var guid in supportedBrowseGuids)
            {
                searchResults.Add(this.CreateBrowseTagInput(guid));
            }
        }

        /// <summary>
        /// Each GUID here adds one browse entry to every search result list.
        /// </summary>
        static readonly string[] supportedBrowseGuids =
        {
            Constants.Activities.Objects.Resource.Guid
        };
    }
}
