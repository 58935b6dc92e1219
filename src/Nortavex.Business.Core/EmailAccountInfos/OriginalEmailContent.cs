/*
 * Holds the body and inline pictures of the message being replied to or forwarded. Sender,
 * recipient, date and subject details are filled in separately through setters.
 */
using Nortavex.Controls;
using System.Collections.Generic;
using System;

namespace Nortavex.Business.EmailAccountInfos
{
    public class OriginalEmailContent
    {
        public string Body { get; private set; }
        public Dictionary<string, byte[]> Pictures { get; private set; }

        // Since most of our data for the sender are resolved on the server,
        // these will be null for mailboxes not belonging to the current user.
        public string SenderEmail { get; set; }
        public DateTime DateSent { get; set; }
        public string RecipientsTo { get; set; }
        public string RecipientsCc { get; set; }
        public string Subject { get; set; }

        public OriginalEmailContent(string originalContent, Dictionary<string, byte[]> originalContentPictures)
        {
            this.Body = originalContent;
            this.Pictures = originalContentPictures;
        }

        /// <summary>
        /// Begin and end names for the salutation, signature and original-content areas, matching
        /// the anchor names built in EmailLayoutPlaceholder.
        /// </summary>
        private static readonly string[] BookmarkNames =
        {
            "salutation_begin", "salutation_end",
            "signature_begin", "signature_end",
            "originalcontent_begin", "originalcontent_end"
        };

        public void RemoveBookmarks()
        {
            // If any one bookmark name appears as plain text in the body, a single removal call is
            // made for all six names and the loop stops. A body with none of them is left
            // untouched. Body must be non-null.
            foreach (var bookmarkName in BookmarkNames)
            {
                if (this.Body.Contains(bookmarkName))
                {
                    this.Body = FormattedTextConverter.HtmlContentRemoveBookmarks(this.Body, BookmarkNames, Pictures);
                    return;
                }
            }
        }
    }
}
