/*
 * Wraps storage calls that queue automatic replies to incoming mail so that a failing storage call
 * is only traced and never reaches the caller. Two entry points read subject and sender from an
 * email activity's properties. The reject path takes a raw MIME message, picks a sender address
 * through a fallback chain, and then hands subject and sender to the string overload. Every path
 * skips the storage call when it has no sender.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser.Tools;
using MailBee.Mime;
using Nortavex.Business;
using Nortavex.Business.CRM;
using Nortavex.Connector.Portal.Settings;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connector.Portal.Helpers
{
    public static class EmailAutoreplyHelper
    {
        private static readonly TraceSource trace = new TraceSource("Connectivity.Mail");

        public static void TryCheckAndCreateAutoReplyMail(IPortalStorage storage, Business.CRM.Activity.Email bi)
        {
            // The assigned person comes first; when no person is set (0), the team id is used, and
            // if neither is set, 0 is passed on as the owner.
            var ownerId = bi.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
            if (ownerId == 0)
            {
                ownerId = bi.Properties["Activity_AssignedTo_Team_ID"].ValueAsInt64;
            }
            var emailSubject = bi.Properties["Activity_Subject"].ValueAsString;
            var emailSender = bi.Properties["Activity_From"].ValueAsString;
            var emailRecipient = bi.Properties["Activity_To"].ValueAsString;

            // Without a sender there is nobody to answer, so no reply is attempted and nothing is
            // traced.
            if (!string.IsNullOrEmpty(emailSender))
            {
                try
                {
                    // Unlike TryCreateAutoReplyMail, this passes the owner and recipient instead
                    // of an email account id.
                    storage.CheckAndCreateAutoReplyMail(ownerId, emailRecipient, emailSender, emailSubject, bi.GUID);
                }
                catch (Exception ex)
                {
                    // Any storage failure is logged with subject, recipient and sender and then
                    // swallowed, so the caller carries on.
                    trace.Error(ex, $"Failed to generate autoreply for email [{emailSubject}] to [{emailRecipient}] from [{emailSender}] due to an error");
                }
            }
        }

        public static void TryCreateAutoReplyMail(IPortalStorage storage, Business.CRM.Activity.Email bi, long emailAccountId)
        {
            var emailSubject = bi.Properties["Activity_Subject"].ValueAsString;
            var emailSender = bi.Properties["Activity_From"].ValueAsString;
            if (!string.IsNullOrEmpty(emailSender))
            {
                try
                {
                    // The account id comes from the caller here, so no owner or recipient is read
                    // from the activity.
                    storage.CreateAutoReplyMail(emailAccountId, emailSender, emailSubject, bi.GUID);
                }
                catch (Exception ex)
                {
                    trace.Error(ex, $"Failed to generate autoreply for email [{emailSubject}] from [{emailSender}] due to an error");
                }
            }
        }

        public static void TryCreateRejectReplyMail(IPortalStorage storage, MailMessage message, EmailAccount emailAccount, string reasonKey)
        {
            string emailSubject = null;
            string emailSender = null;

            // A null message still reaches the string overload with a null subject and sender,
            // which then traces the missing sender.
            if (message != null)
            {
                emailSubject = message.Subject;

                // Sender priority is the first Reply-To address, then Return-Path, then From. For
                // example, a message with no Reply-To but a Return-Path uses the Return-Path.
                if (message.ReplyTo.Count > 0)
                {
                    emailSender = message.ReplyTo[0].Email;
                }

                if (string.IsNullOrEmpty(emailSender))
                {
                    emailSender = message.ReturnPath;
                }

                if (string.IsNullOrEmpty(emailSender))
                {
                    emailSender = message.From.Email;
                }
            }

            TryCreateRejectReplyMail(storage, emailSubject, emailSender, emailAccount, reasonKey);
        }

        public static void TryCreateRejectReplyMail(IPortalStorage storage, string subject, string fromAsString, EmailAccount emailAccount, string reasonKey)
        {
            // A missing sender is written to the trace as an error instead of being thrown.
            if (string.IsNullOrEmpty(fromAsString))
            {
                trace.Error($"Failed to generate autoreply for email [{subject}] because it doesn't have sender.");
            }
            else
            {
                try
                {
                    storage.CreateRejectReplyMail(emailAccount, fromAsString, subject, reasonKey);
                }
                catch (Exception ex)
                {
                    trace.Error(ex, $"Failed to generate autoreply for email [{subject}] from [{fromAsString}] due to an error");
                }
            }
        }
    }
}
