using System.Text;

using Nortavex.Controls;
using Nortavex.Utils;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Provides ways to extract the body of a portal activity item.
    /// </summary>
    public class ActivityBodyConverter : ActivityBodyConverter<PortalActivityItem>
    {
    }

    /// <summary>
    /// Provides ways to extract the body of a portal activity item.
    /// </summary>
    /// <typeparam name="T">The type of the portal activity item.</typeparam>
    public class ActivityBodyConverter<T> where T : PortalActivityItem
    {
        /// <summary>
        /// Specifies the text prefix of the additional information text block.
        /// </summary>
        public const string AdditionalInfoTextPrefix = "####---------Nortavex Prime Info--------####";
        /// <summary>
        /// Specifies the text postfix of the additional information text block.
        /// </summary>
        public const string AdditionalInfoTextPostfix = "####-------- Nortavex Prime Info -------####";

        /// <summary>
        /// Gets the portal.
        /// </summary>
        /// <value>The portal.</value>
        protected OblaTec.BW2Browser.Portal Portal { get { return OblaTec.BW2Browser.Portal.CurrentInstance; } }
        /// <summary>
        /// Gets or sets whether the output should be plain text or rtf/html depending on the original source body.
        /// </summary>
        public bool IsPlainText { get; set; }
        /// <summary>
        /// Gets or sets whether additional information about the activity should be appended if meaningful.
        /// Only when output is rtf/html.
        /// If output is plain text this parameter is ignored and no additional information is appended.
        /// </summary>
        public bool AppendAdditionalInformation { get; set; }

        /// <summary>
        /// A null format falls back to "Long"; the contact and project formats follow the same
        /// rule.
        /// </summary>
        private string accountFormat;

        /// <summary>
        /// Gets or sets the account format.
        /// </summary>
        /// <value>The account format.</value>
        public string AccountFormat
        {
            get => this.accountFormat ?? "Long";
            set => this.accountFormat = value;
        }

        private string contactFormat;

        /// <summary>
        /// Gets or sets the contact format.
        /// </summary>
        /// <value>The contact format.</value>
        public string ContactFormat
        {
            get => this.contactFormat ?? "Long";
            set => this.contactFormat = value;
        }

        private string projectFormat;

        /// <summary>
        /// Gets or sets the project format.
        /// </summary>
        /// <value>The project format.</value>
        public string ProjectFormat
        {
            get => this.projectFormat ?? "Long";
            set => this.projectFormat = value;
        }

        /// <summary>
        /// Extracts the body of the portal activity item.
        /// </summary>
        /// <param name="activity">The activity to extract the body from.</param>
        /// <returns>The extracted body.</returns>
        public string ExtractBody(T activity)
        {
            var bodyText = activity.Body;
            
            if (IsPlainText)
            {
                // Order matters: RTF is tested first, then standard HTML, then the portal's own
                // HTML flavour. A body that matches none of them passes through unchanged.
                if (FormattedTextConverter.IsRtf(bodyText))
                    bodyText = FormattedTextConverter.ConvertRtfToPlainText(bodyText);
                else if (FormattedTextConverter.IsHtml(bodyText))
                    bodyText = FormattedTextConverter.ConvertHtmlToPlainText(bodyText);
                else if (OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(bodyText))
                    bodyText = OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Text(bodyText);
            }
            else
            {
                // Standard HTML is kept as it is. Only portal HTML that is not already standard
                // HTML is converted, so the same text is never converted twice.
                if (FormattedTextConverter.IsRtf(bodyText))
                    bodyText = FormattedTextConverter.ConvertToHtml(bodyText);
                else if (!FormattedTextConverter.IsHtml(bodyText) && OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(bodyText))
                    bodyText = OblaTec.BW2Browser.Tools.FormattedTextConverter.GetHtml(bodyText);
            }

            // The block is added only when the activity has something to report. Subclasses widen
            // this check, for example appointments with meetings.
            if (AppendAdditionalInformation && ActivityHasAdditionalInformation(activity))
            {
                if (IsPlainText)
                    bodyText += GetActivityAdditionalText(activity);
                else
                {
                    // Find index right before end-body
                    var index = bodyText.IndexOf("</body>", System.StringComparison.InvariantCultureIgnoreCase);
                    // With no closing body tag, as in plain text or an HTML fragment, the block
                    // goes at the very end.
                    if (index < 0)
                        index = bodyText.Length;

                    // Insert additional information
                    bodyText = bodyText.Insert(index, GetActivityAdditionalText(activity));
                }
            }

            // Cleaning runs last so that the appended block is cleaned as well.
            bodyText = bodyText.RemoveInvalidXmlChars();
            bodyText = bodyText.RemoveInvalidUtf8Chars();

            return bodyText;
        }

        /// <summary>
        /// Removes the Nortavex specific additional text block from an e-mail message.
        /// </summary>
        /// <param name="exchangeText">The exchange text.</param>
        /// <returns></returns>
        public string RemoveActivityAdditionalText(string exchangeText)
        {
            if (string.IsNullOrEmpty(exchangeText))
                return exchangeText;

            // Prefixes preceded by a line break are searched first, so the break that AppendPrefix
            // wrote before the marker is removed with the block.
            var startIndex = exchangeText.IndexOf("\r\n" + AdditionalInfoTextPrefix);
            if (startIndex < 0)
                startIndex = exchangeText.IndexOf("<br/>" + AdditionalInfoTextPrefix);
            if (startIndex < 0)
                startIndex = exchangeText.IndexOf(AdditionalInfoTextPrefix);

            var endIndex = exchangeText.IndexOf(AdditionalInfoTextPostfix);

            if (startIndex >= 0)
            {
                // When the postfix follows the prefix, only the block is cut out. For
                // "A\r\n####...P...####B" this leaves "AB". Without a postfix after the prefix,
                // everything from the prefix onward is dropped.
                if (endIndex > 0 && endIndex > startIndex)
                    exchangeText = exchangeText.Remove(startIndex, endIndex + AdditionalInfoTextPostfix.Length - startIndex);
                else
                    exchangeText = exchangeText.Substring(0, startIndex);
            }

            return exchangeText;
        }

        /// <summary>
        /// Appends a line break to the specified StringBuilder.
        /// Line break is determined by the IsPlainText property. @r\n for plain text and <br/> for HTML.
        /// </summary>
        /// <param name="text">The text.</param>
        protected void AppendLine(StringBuilder text)
        {
            // The separator must match what RemoveActivityAdditionalText searches for: "\r\n" or
            // "<br/>".
            text.Append(IsPlainText ? "\r\n" : "<br/>");
        }

        /// <summary>
        /// Appends the specified text with a Nortavex specific prefix to the additional text block.
        /// </summary>
        /// <param name="text">The text.</param>
        protected void AppendPrefix(StringBuilder text)
        {
            // Layout is a line break, the prefix, then another line break, so the content starts
            // on its own line.
            AppendLine(text);
            text.Append(AdditionalInfoTextPrefix);
            AppendLine(text);
        }

        /// <summary>
        /// Appends the specified text with a Nortavex specific postfix to the additional text block.
        /// </summary>
        /// <param name="text">The text.</param>
        protected void AppendPostfix(StringBuilder text)
        {
            text.Append(AdditionalInfoTextPostfix);
        }

        /// <summary>
        /// Determines whether additional text about the activity has to be appended.
        /// </summary>
        /// <param name="activity">The activity.</param>
        /// <returns>
        /// 	<c>true</c> if additional text has to be appended; otherwise, <c>false</c>.
        /// </returns>
        protected virtual bool ActivityHasAdditionalInformation(T activity)
        {
            // Id 0 means "not set".
            return activity.ProjectId != 0 || activity.AccountId != 0;
        }

        /// <summary>
        /// Appends additional text about an activity, e.g. information about a meeting.
        /// </summary>
        /// <param name="activity">The activity.</param>
        /// <param name="text">The text.</param>
        protected virtual void AppendAdditionalText(T activity, StringBuilder text)
        {
            // Activity is connected to a project and/or account
            var projectId = activity.ProjectId;

            // Activity is connected to an address
            var accountId = activity.AccountId;

            // Append project
            text.AppendFormat(Portal.Translation.GetFieldCurrentCaption("ExchangeActivityTextProject"),
                              projectId != 0
                                  ? Portal.Cache.GetItemText(projectId, ProjectFormat)
                                  : string.Empty);
            // The project and address lines are always written, even when empty, so the block
            // keeps a fixed layout.
            AppendLine(text);

            // Append account
            text.AppendFormat(Portal.Translation.GetFieldCurrentCaption("ExchangeActivityTextAddress"),
                              accountId != 0
                                  ? Portal.Cache.GetItemText(accountId, AccountFormat)
                                  : string.Empty);
            AppendLine(text);

            // A contact is listed only when an account is also set.
            if (accountId != 0)
            {
                var contactId = activity.ContactId;
                if (contactId != 0)
                {
                    // Append contact
                    text.AppendFormat(Portal.Translation.GetFieldCurrentCaption("ExchangeActivityTextContact"),
                                      Portal.Cache.GetItemText(contactId, ContactFormat));
                    AppendLine(text);
                }
            }
        }

        /// <summary>
        /// Gets the additional activity text.
        /// </summary>
        /// <param name="activity">The activity.</param>
        /// <returns>The additional activity information.</returns>
        protected string GetActivityAdditionalText(T activity)
        {
            // Order is prefix, content, postfix. RemoveActivityAdditionalText depends on the
            // markers wrapping the content.
            var text = new StringBuilder();
            AppendPrefix(text);
            AppendAdditionalText(activity, text);
            AppendPostfix(text);
            return text.ToString();
        }
    }
}
