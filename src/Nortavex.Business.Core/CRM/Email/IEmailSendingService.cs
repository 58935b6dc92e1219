/*
 * Declares the email send queue: adding an email with an optional start time, removing it, and
 * marking it as immediate. It also covers the checks before sending and a validation that writes
 * to a trace source.
 */
using OblaTec.BW2Browser.Database;
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Email
{
    public interface IEmailSendingService
    {
        void AddToQueue(DBScript script, ItemUniqueId emailId, bool hasProjectAccount, DateTime? startTime);
        void RemoveFromQueue(DBScript script, ItemUniqueId emailId);
        bool ValidateEmailsToSend(System.Diagnostics.TraceSource traceSource);
        void SetImmediately(DBScript script, ItemUniqueId emailId);
        bool CanSetImmediately(ItemUniqueId emailId);
        CanSendResults CanSend(CanSendParameters canSendParameters);
    }
}
