// Stand-in for MailBee.NET (not served by any registry): the option and value enumerations of
// MailBee.Mime that the parts use.
using System;

namespace MailBee.Mime
{
    /// <summary>The Sensitivity header: absent (None), Normal, Personal, Private or Company-Confidential.</summary>
    public enum MailSensitivity
    {
        None = 0,
        Normal,
        Personal,
        Private,
        CompanyConfidential
    }

    /// <summary>Importance / X-Priority of a message; None when the header is absent.</summary>
    public enum MailPriority
    {
        None = 0,
        Highest,
        High,
        Normal,
        Low,
        Lowest
    }

    public enum HeaderEncodingOptions
    {
        None = 0
    }

    [Flags]
    public enum NewAttachmentOptions
    {
        None = 0,
        /// <summary>The attachment is an inline part (e.g. a picture the HTML body refers to by cid).</summary>
        Inline = 1
    }

    public enum MailTransferEncoding
    {
        /// <summary>Chosen from the data: 7bit, quoted-printable or base64.</summary>
        None = 0,
        Base64
    }

    /// <summary>Whether a plain-text body is made from the HTML body.</summary>
    public enum HtmlToPlainAutoConvert
    {
        Never = 0,
        IfNoPlain
    }

    [Flags]
    public enum HtmlToPlainConvertOptions
    {
        None = 0,
        /// <summary>Links are written with their URL after the link text.</summary>
        UseLinkURLs = 1
    }

    /// <summary>Whether an HTML body is made from the plain-text body.</summary>
    public enum PlainToHtmlAutoConvert
    {
        Never = 0,
        IfNoHtml
    }

    [Flags]
    public enum TnefExtractionOptions
    {
        None = 0,
        /// <summary>Only the attachments are read, the message properties are skipped.</summary>
        IgnoreProperties = 1,
        /// <summary>Only the RTF body is extracted (as "richbody.rtf").</summary>
        Rtf = 2
    }
}
