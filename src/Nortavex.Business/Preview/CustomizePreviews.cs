/*
 * Saves preview layout records with one history row per save, and serves active layouts to
 * previews from a process-wide cache keyed by business object ID. GetPreviewLayout checks the
 * cache under a lock, queries the database outside the lock on a miss and caches only non-empty
 * results, so a business object without an active layout is queried again on every call.
 */
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using System.Collections;
using Nortavex.Utils;

namespace Nortavex.Business.Preview
{
    public class CustomizePreviews : OblaTec.BusinessSuite.BusinessSuiteBase
    {
        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);
            var id = this.Properties[IdPropertyName].ManagedValue;
            if (id == null)
                return;

            var @user = this.Portal.User.Name;
            var layout = this.Properties[LayoutPropertyName].ManagedValue;

            dbs.AddSQL(AddHistorySQL
                , new object[]
                {
                    @user,
                    id,
                    layout
                }
            );

        }

        private static readonly object lockObjt = new object();

        /// <summary>
        /// Entries are added but never removed or replaced by a save, so a saved layout does not
        /// change a value that is already cached.
        /// </summary>
        private static readonly Lazy<IDictionary<Int64, String>> previewLayouts = new Lazy<IDictionary<long, string>>(CustomizePreviews.CreatePreviewLayouts);


        private static IDictionary<long, string> CreatePreviewLayouts()
        {
            return new Dictionary<long, string>();
        }

        public static string GetPreviewLayout(long boiId)
        {
            lock (lockObjt)
            {
                string foundLayout;
                if (previewLayouts.Value.TryGetValue(boiId, out foundLayout))
                {
                    return foundLayout;
                }

            }

            // Runs without holding the lock, so the database round-trip does not block cache reads
            // for other IDs.
            var table = OblaTec.BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(string.Format(GetLayoutSQL, boiId));
            if (table.RowCount == 0)
            {
                return String.Empty;
            }

            var layout = table.GetValue(LayoutPropertyName).ToString();
            if (String.IsNullOrEmpty(layout))
                return String.Empty;

            // Only non-empty layouts reach the cache.
            lock (lockObjt)
            {
                previewLayouts.Value[boiId] = layout;
            }

            return layout;

        }

        private const string IdPropertyName = "BusinessObjectPreview_ID";
        private const string LayoutPropertyName = "BusinessObjectPreview_Layout";

        private const string AddHistorySQL = @"INSERT INTO [dbo].[tbw2BusinessObjectPreviewLayoutHistory]
           ([BusinessObjectPreviewLayoutHistory_UserCode]
           ,[BusinessObjectPreviewLayoutHistory_BusinessObjectPreview_ID]
           ,[BusinessObjectPreviewLayoutHistory_Value])
     VALUES
           (@1
           ,@2
           ,@3)";

        private const string GetLayoutSQL = @"
SELECT [BusinessObjectPreview_Layout]
FROM [dbo].[tbw2BusinessObjectPreview]
WHERE [BusinessObjectPreview_IsActive] = 1 AND [BusinessObjectPreview_BusinessObject_ID] = {0}";
    }
}
