/*
 * Looks up the document that holds an activity's embedded pictures and loads its picture
 * attachments through ActivityBase. Each guard, whether no item is selected, no matching activity
 * row exists, or the stored document id is zero, returns null rather than an empty dictionary, so
 * callers must check for null.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Activities;

using Nortavex.Controls;
using Nortavex.Controls.Preview;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews;

namespace Nortavex.Business.Preview.Activity
{
    /// <summary>
    /// Feeds the template preview with data for the activity chosen through SetSelectedItem, adding
    /// embedded-image lookup to the wrapped provider.
    /// </summary>
    public class ActivitiesDataProvider : DataProviderBase
    {
        public ActivitiesDataProvider(IPreviewDataProvider dataProvider) : base(dataProvider)
        {
        }

        public override Dictionary<string, byte[]> GetEmbeddedImages(string propertyName)
        {
            // An id of zero means nothing is selected, for example after the grid focus moves to a
            // non-row item.
            var id = SelectedItem.Id;
            if (id == 0)
                return null;

            // ReSharper disable once UseStringInterpolation
            const string sql = @"
SELECT Activity_EmbeddedPictures_Document_ID
FROM [dbo].[terpActivities]
WHERE [Activity_ID] = {0}";
            var query = string.Format(sql, id);

            var result = Portal.GetTable(query);
            if (result.RowCount == 0)
                return null;

            // Only the first column of the first row is read, as the query selects a single column
            // for one activity id.
            var docId = Convert.ToInt64(result.GetValue(0, 0));
            if (docId == 0)
                return null;

            return ActivityBase.LoadPictureAttachment(docId);
        }
    }
}
