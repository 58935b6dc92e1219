using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Nortavex.BW2Client.Extensions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Common.ItemEmails
{
    /// <summary>
    /// Inserts text blocks into an HTML e-mail body: after each bookmark (an anchor
    /// <c>&lt;a name="..."&gt;</c>) that names a text block for the item, the block's text in the
    /// e-mail's language (the user's language when it has none there), its "{...}" placeholders
    /// filled from the item.
    /// </summary>
    public abstract class EmailTextBlockService<T> : IEmailTextBlockService where T : BusinessItem
    {
        private static readonly Regex BookmarkPattern = new Regex("<a\\s[^>]*\\bname\\s*=\\s*[\"']?([^\"'\\s>]+)", RegexOptions.IgnoreCase);

        protected readonly Portal portal;

        protected EmailTextBlockService(Portal portal)
        {
            this.portal = portal;
        }

        public string InsertTextBlocks(string body, BusinessItem item, int languageNumber)
        {
            if (string.IsNullOrEmpty(body))
            {
                return body;
            }

            var typedItem = (T)item;
            var bookmarks = BookmarkPattern.Matches(body).Cast<Match>().Select(m => m.Groups[1].Value).Distinct().ToList();
            foreach (var bookmark in bookmarks)
            {
                var textBlockId = GetTextBlockId(bookmark, typedItem);
                if (textBlockId == 0)
                {
                    continue;
                }

                var text = LoadTextBlock(textBlockId, languageNumber);
                if (string.IsNullOrEmpty(text))
                {
                    continue;
                }

                text = ReplaceTextBlockPlaceholders(typedItem, Nortavex.Controls.FormattedTextConverter.ConvertToHtml(text));
                body = Nortavex.Controls.FormattedTextConverter.AddHtmlContentAfterBookmark(body, bookmark, text, Nortavex.Controls.FormattedTextConverter.MergeOptions.None, null);
            }

            return body;
        }

        /// <summary>
        /// The text block a bookmark stands for; 0 = none. No bookmark names one here.
        /// </summary>
        protected virtual long GetTextBlockId(string bookmark, T item)
        {
            return 0;
        }

        /// <summary>
        /// Fills the placeholders from the item's own properties; unknown ones stay for the
        /// caller.
        /// </summary>
        protected virtual string ReplaceTextBlockPlaceholders(T item, string text)
        {
            IPlaceholderService placeholderService = new PlaceholderService();
            if (!placeholderService.ContainsPlaceholders(text))
            {
                return text;
            }

            var replacements = new Dictionary<string, object>();
            AddPropertiesToReplacements(item, replacements);
            placeholderService.Init(replacements, Thread.CurrentThread.CurrentUICulture, PlaceholderReplacementKeyNotFoundOption.KeepPlaceholder);
            return placeholderService.ReplaceAsString(text);
        }

        /// <summary>
        /// The first value added for a name wins, so the item's own properties come before those of
        /// its account, contact or project.
        /// </summary>
        protected void AddPropertiesToReplacements(BusinessItem item, Dictionary<string, object> replacements)
        {
            foreach (BusinessProperty property in item.Properties.GetProperties())
            {
                if (!replacements.ContainsKey(property.Name))
                {
                    replacements.Add(property.Name, property.Value);
                }
            }
        }

        private string LoadTextBlock(long textBlockId, int languageNumber)
        {
            Table table;
            using (var dbs = portal.CreateDBScript())
            {
                dbs.AddSelect("TextBlock",
                    $"SELECT Description_Description{languageNumber:00} AS Remarks, Description_Description{portal.User.CurrentLanguageNumber:00} AS RemarksCL" +
                    " FROM terpCaptions JOIN terpDescriptions ON Description_ID = Caption_ID" +
                    " WHERE Caption_BOID = @1 AND Caption_ID = @2",
                    Constants.Common.Objects.TextBlock.Id, textBlockId);
                table = dbs.Execute().GetTable("TextBlock");
            }

            if (table == null || table.RowCount == 0)
            {
                return null;
            }

            var text = table.GetValueAsString(0, "Remarks");
            return string.IsNullOrEmpty(text) ? table.GetValueAsString(0, "RemarksCL") : text;
        }
    }
}
