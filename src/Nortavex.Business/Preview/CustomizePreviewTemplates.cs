/*
 * Records the layout of a preview template in a history table each time the template is saved, and
 * serves layouts by template code from a cache shared across the process. OnSaveInternal lets the
 * base save run first, then adds the history insert to the same DBScript. GetPreviewTemplateLayout
 * checks the cache under a lock, queries the database on a miss, and caches only layouts that are
 * not empty.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Object = System.Object;

namespace Nortavex.Business.Preview
{
    public class CustomizePreviewTemplates : BusinessSuiteBase
    {
        /// <summary>
        /// OnSaveInternal supplies the user name, template ID and layout, matching the three
        /// columns in order.
        /// </summary>
        private const string AddHistorySQL =
@"INSERT INTO [dbo].[tbw2BusinessObjectPreviewTemplateLayoutHistory]
           ([BusinessObjectPreviewTemplateLayoutHistory_UserCode]
           ,[BusinessObjectPreviewTemplateLayoutHistory_BusinessObjectPreviewTemplate_ID]
           ,[BusinessObjectPreviewTemplateLayoutHistory_Value])
     VALUES
           (@1
           ,@2
           ,@3)";

        private const string IdPropertyName = "BusinessObjectPreviewTemplate_ID";
        private const string LayoutPropertyName = "BusinessObjectPreviewTemplate_Layout";

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            var id = Properties[IdPropertyName].ManagedValue;
            // A template without an ID gets no history row, because the row would have nothing to
            // point at.
            if(id == null)
            {
                return;
            }

            var userCode = Portal.User.Name;
            var layout = Properties[LayoutPropertyName].ManagedValue;
            dbs.AddSQL(AddHistorySQL, userCode, id, layout);
        }

        private const string GetLayoutSQL =
@"
SELECT [BusinessObjectPreviewTemplate_Layout]
FROM [dbo].[tbw2BusinessObjectPreviewTemplate]
WHERE [BusinessObjectPreviewTemplate_Code] = '{0}'";

        private static readonly Object lockObjt = new Object();

        /// <summary>
        /// Nothing in this class removes or updates entries, so a cached layout is served as it was
        /// first read until the process restarts.
        /// </summary>
        private static readonly Lazy<IDictionary<string, string>> previewTemplateLayouts = 
            new Lazy<IDictionary<string, string>>(CreatePreviewTemplateLayouts);

        private static IDictionary<string, string> CreatePreviewTemplateLayouts()
        {
            return new Dictionary<string, string>();
        }

        public static string GetPreviewTemplateLayout(string code)
        {
            // The lock covers only the dictionary, and the query below runs without it, so two
            // threads that miss on the same code may both query it; the later write wins.
            lock (lockObjt)
            {
                if(previewTemplateLayouts.Value.TryGetValue(code, out var previewTemplateLayout))
                {
                    return previewTemplateLayout;
                }
            }

            // Quotes are doubled because the code sits inside a quoted literal, e.g. A'B becomes
            // 'A''B'.
            var getLayoutSQL = String.Format(GetLayoutSQL, code?.Replace("'", "''"));
            var layoutTable = Portal.CurrentInstance.GetTableNoCacheUpdate(getLayoutSQL);
            // A missing or empty layout returns String.Empty and is not cached, so the next call
            // for that code queries again.
            if(layoutTable.RowCount == 0)
            {
                return String.Empty;
            }

            var layout = layoutTable.GetValue(LayoutPropertyName).ToString();
            if(String.IsNullOrEmpty(layout))
            {
                return String.Empty;
            }

            lock (lockObjt)
            {
                previewTemplateLayouts.Value[code] = layout;
            }
            return layout;
        }
    }
}
