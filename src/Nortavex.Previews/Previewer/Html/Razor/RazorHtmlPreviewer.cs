/*
 * Renders a preview from Razor templates. InitPreviewer compiles the view's title and body
 * templates once per preview name and BOID and keeps them in a cache shared by all instances.
 * GetModel then runs the main SQL together with any named supplementary queries and renders both
 * templates against a PreviewModel built from the results. The previewer passes itself into that
 * model, so its public helpers are what the templates can call. InitPreviewer must run before
 * GetModel, because GetModel reads the template it sets.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.ImageCache;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.HtmlRazorEngine;
using Nortavex.Previews.Models;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Previews.Previewer.Html.Razor
{
    class RazorHtmlPreviewer : HtmlPreviewerBase<ViewRazorHtmlInfo>, IPortalProvider
    {
        /// <summary>
        /// The field is static, so compiled templates outlive a single previewer instance; nothing
        /// here removes entries.
        /// </summary>
        static Lazy<IDictionary<string, RazorTemplateInfo>> lazyTemplates = new Lazy<IDictionary<string, RazorTemplateInfo>>(() => new Dictionary<string, RazorTemplateInfo>());

        IDictionary<string, RazorTemplateInfo> Templates
        {
            get
            {
                return lazyTemplates.Value;
            }
        }
        readonly IRazorEngine razorEngine;
        RazorTemplateInfo template;

        public RazorHtmlPreviewer(IRazorEngine razorEngine)
        {
            this.razorEngine = razorEngine;
        }

        public string GetTranslationText(string key)
        {
            return DataProvider.Portal.Translation.GetTranslationText(key);
        }
        
        public string GetItemTextShortFromCache(long itemId)
        {
            return DataProvider.Portal.Cache.GetItemTextShort(itemId);
        }

        public string GetItemTextMediumFromCache(long itemId)
        {
            return DataProvider.Portal.Cache.GetItemTextMedium(itemId);
        }

        public string GetItemTextLongFromCache(long itemId)
        {
            return DataProvider.Portal.Cache.GetItemTextLong(itemId);
        }

        /// <summary>
        /// Formats a range with "ddd, dd.MM." patterns. The start year is written when the years
        /// differ or both values fall on the same day, and a time is added only when it is not
        /// exactly midnight. For example, 09:30 to 11:00 on one day gives "ddd, dd.MM.yyyy 09:30 -
        /// 11:00", while two midnight values in one year give "ddd, dd.MM. - ddd, dd.MM.yyyy".
        /// DateTime.MinValue means missing: a missing start prints the translated NoStartDate text
        /// in parentheses, and a missing end adds nothing.
        /// </summary>
        public string GetDateTimeRangeInfo(DateTime start, DateTime end)
        {
            StringBuilder stringBuilder = new StringBuilder();
            if (start != DateTime.MinValue)
            {
                stringBuilder.Append(start.ToString("ddd, dd.MM."));

                if (start.Year != end.Year || start.Date == end.Date)
                {
                    stringBuilder.Append(start.ToString("yyyy"));
                }

                if (start.TimeOfDay.TotalMinutes > 0)
                {
                    stringBuilder.Append(start.ToString(" HH:mm"));
                }
            }
            else
            {
                stringBuilder.AppendFormat("({0})", GetTranslationText("NoStartDate"));
            }

            if (end != DateTime.MinValue)
            {
                if (end.Date == start.Date)
                {
                    if (end.TimeOfDay.TotalMinutes > 0)
                    {
                        stringBuilder.AppendFormat(" - {0}", end.ToString("HH:mm"));
                    }
                }
                else
                {
                    stringBuilder.AppendFormat(" - {0}", end.ToString("ddd, dd.MM.yyyy"));

                    if (end.TimeOfDay.TotalMinutes > 0)
                    {
                        stringBuilder.Append(end.ToString(" HH:mm"));
                    }
                }
            }

            return stringBuilder.ToString();
        }

        public long GetCurrentUserId()
        {
            return DataProvider.Portal.User.ID;
        }

        public string GetPortalGuid()
        {
            return DataProvider.Portal.GUID;
        }

        /// <summary>
        /// Text not already recognized as HTML or an HTML fragment is converted first; the result
        /// then goes through CheckImages with the given property name.
        /// </summary>
        public string ConvertToHtml(string source, string propertyName = null)
        {
            if (!FormattedTextConverter.IsHtmlOrHtmlFragment(source))
            {
                source = FormattedTextConverter.ConvertToHtml(source);
            }

            return CheckImages(source, propertyName);
        }

        protected override void InitPreviewer()
        {
            base.InitPreviewer();

            // The key combines preview name and BOID, so a repeated pair reuses the stored
            // template instead of compiling it again.
            string key = $"{Preview.Name}-{DataProvider.BOID}";

            if (Templates.TryGetValue(key, out RazorTemplateInfo cachedTemplate))
            {
                template = cachedTemplate;
                return;
            }

            LogContextInfo contextInfo = new LogContextInfo
            {
                SourceType = GetType().FullName,
                Code = key,
                EventName = "CompilationTemplate"
            };

            // Compilation runs inside the trace, so its duration is logged under the
            // CompilationTemplate event with the key as code; Title stays null when the view has
            // no title.
            DataProvider.PreviewTrace.TraceExecutionTime(() =>
            {
                template = new RazorTemplateInfo
                {
                    Title = ViewType.Title == null ? null : razorEngine.CompileTemplate<PreviewModel>(ViewType.Title.Body),
                    Body = razorEngine.CompileTemplate<PreviewModel>(ViewType.Body)
                };
            }, contextInfo);

            Templates.Add(key, template);
        }

        protected override async Task<TitleContenHtmlViewerModel> GetModel()
        {
            var itemKey = "SQL";

            // Supplementary queries are keyed by their Name. ToDictionary throws on duplicate
            // names, and a name of "SQL" would clash with the main query added next.
            var queris = ViewType.PreviewDatas == null ? new Dictionary<string, string>() : new Dictionary<string, string>(ViewType.PreviewDatas.ToDictionary(k => k.Name, v => v.SQL));

            var sql = DataProvider.GetSQL(ViewType.SQL);
            queris.Add(itemKey, sql);

            var table = await DataProvider.GetTableRowsAsync(queris);

            // The main query must return at least one row, since First throws on an empty result;
            // only that first row feeds the model.
            var itemTableRow = table[itemKey].First();

            // Every other result set is passed to the model under its query name.
            var suplimentaryItems = table.Where(i => i.Key != itemKey).ToDictionary(k => k.Key, v => v.Value);

            var previewModel = new PreviewModel(this, itemTableRow, suplimentaryItems);

            var titleContent = template.Title == null ? string.Empty : razorEngine.Render(template.Title, previewModel);
            var bodyContent = razorEngine.Render(template.Body, previewModel);

            return new TitleContenHtmlViewerModel { TitleContent = titleContent, BodyContent = bodyContent };
        }

        /// <summary>
        /// Loads the portal image at a square of size by size pixels and returns it as
        /// Base64-encoded PNG data.
        /// </summary>
        public string GetIconBase64Encoded(string iconKey, int size)
        {
            Size iconSize = new Size(size, size);
            Bitmap icon = DataProvider.Portal.Images.GetImage(iconKey, iconSize);

            using (var memoryStream = new MemoryStream())
            {
                icon.Save(memoryStream, ImageFormat.Png);

                return Convert.ToBase64String(memoryStream.ToArray());
            }
        }
    }
}
