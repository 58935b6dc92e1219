/*
 * Provider for read-only contexts. It reports HTML format and the read-only purpose and refuses
 * every attempt to select an account. It supplies no account info, no senders and no reply sender,
 * and throws NotImplementedException when original content is requested.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;

namespace Nortavex.Business.EmailAccountInfos
{
    public class ReadOnlyEmailAccountInfoProvider : IEmailAccountInfoProvider
    {
        public ReadOnlyEmailAccountInfoProvider()
        {
        }

        public EmailFormat Format
        {
            get { return EmailFormat.Html; }
        }

        public EmailPurpose Purpose
        {
            get { return EmailPurpose.Readonly; }
        }
        public OriginalEmailContent OriginalContent
        {
            get { throw new NotImplementedException(); }
        }

        /// <summary>
        /// Both overloads return false whatever the argument, so a selection never takes effect.
        /// </summary>
        public bool SetEmailAccountInfo(string emailAddress)
        {
            return false;
        }

        public bool SetEmailAccountInfo(long emailAccountId)
        {
            return false;
        }

        public EmailAccountInfo GetEmailAccountInfo()
        {
            // Abort since this provider is readonly
            return null;
        }

        public string[] GetSenderList()
        {
            // Empty arrays rather than null, so callers can enumerate the result directly.
            return new string[] { };
        }

        public string[] GetSenderList(long ownerId)
        {
            return new string[] { };
        }

        public string GetReplySender(string[] recipientEmails)
        {            
            return null;
        }
    }
}
