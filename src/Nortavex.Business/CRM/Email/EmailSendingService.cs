/*
 * Keeps the outgoing-email queue table terpEmailSendingItems in step with email activities, and
 * checks whether an email may be sent. AddToQueue, SetImmediately and RemoveFromQueue only add SQL
 * to a DBScript the caller supplies. The read-side checks query through the Portal given to the
 * constructor. After each queue insert or reschedule, the activity's Activity_DatePendingSend is
 * copied from the queue time. ValidateEmailsToSend reports activities whose outbox icon and queue
 * row disagree. CanSend runs a fixed sequence of checks and returns the first one that fails.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Email
{
	public class EmailSendingService : IEmailSendingService
	{
		private Portal Portal { get; }

		public EmailSendingService(Portal portal)
		{
			Portal = portal;
		}

		/// <summary>
		/// Counts email and calendar-email activities outside the recycle bin whose outbox icon
		/// disagrees with the queue: either an outbox icon with no queue time, or another icon
		/// while a queue time exists. AND binds tighter than OR, so the two pairs act as
		/// alternatives. Returns true only when the count is zero or less; otherwise it logs the
		/// count and returns false.
		/// </summary>
		public bool ValidateEmailsToSend(TraceSource traceSource)
		{
			var sql =
$@"
SELECT COUNT(*)
FROM [terpActivities]
LEFT JOIN [terpEmailSendingItems] ON [EmailSendingItem_Activity_ID] = [Activity_ID]
WHERE 
    [Activity_BOID] IN ({Nortavex.Business.Constants.Activities.Objects.Email.Id}, {Nortavex.Business.Constants.Activities.Objects.CalendarEmail.Id}) AND
    [Activity_RecycleBin] = 0 AND
    (
    	[Activity_Icon_Dimension_ID] = {Nortavex.Business.Constants.Activities.Dimensions.EmailIconOutbox.Id} AND [EmailSendingItem_Time] IS NULL OR
        [Activity_Icon_Dimension_ID] <> {Nortavex.Business.Constants.Activities.Dimensions.EmailIconOutbox.Id} AND [EmailSendingItem_Time] IS NOT NULL
    )";

			var inconsistentEmailCount = Convert.ToInt32(Portal.GetSQLValue(sql));

			if (inconsistentEmailCount <= 0)
			{
				return true;
			}

			traceSource.Error1($@"Found {inconsistentEmailCount} inconsistent emails with queue!");

			return false;
		}

		public void AddToQueue(DBScript script, ItemUniqueId emailId, bool hasProjectAccount, DateTime? startTime)
		{
			// Normal is always allowed. A start time adds AtTime, a project account adds
			// AsProjectAccount, and both together also add AsProjectAccountAtTime. Example: a
			// project account with no start time gives {Normal, AsProjectAccount}.
			var allowedPriorities = new List<EmailSendingPriority>() { EmailSendingPriority.Normal };

			if (startTime.HasValue)
			{
				allowedPriorities.Add(EmailSendingPriority.AtTime);
			}

			if (hasProjectAccount)
			{
				allowedPriorities.Add(EmailSendingPriority.AsProjectAccount);

				// AsProjectAccountAtTime is added only when a start time is given.
				if (startTime.HasValue)
				{
					allowedPriorities.Add(EmailSendingPriority.AsProjectAccountAtTime);
				}
			}

			// Max compares the enum's underlying values, so which priority wins depends on how
			// EmailSendingPriority numbers its members.
			var priority = allowedPriorities.Max();
			// An Id of 0 means no numeric ID is known. In that case the resolver string the script
			// returns for the GUID is spliced into the SQL wherever the activity ID is needed.
			var idResolver = emailId.Id == 0
				? ResolveID.GetResolverString(script, emailId.Guid)
				: emailId.Id.ToString();

			// With a start time, the row gets that exact timestamp. Without one, the FROM/WHERE
			// tail is spliced into the inner SELECT: the time becomes the latest queued time of
			// the same priority plus the registry delay. If that priority has no rows, MAX yields
			// NULL and GETDATE() is used. Example: a delay of 30 and a latest time of 10:00:00
			// give 10:00:30.
			var currentTime = startTime.HasValue
				? script.Portal.DBHelper.GetTimeStamp(startTime.Value, DateFormat.GeneralDate) + @" AS [EmailSendingItem_Time]"
				: $@"ISNULL(DATEADD(SECOND, {Nortavex.Business.Constants.Activities.Registry.EmailSendingDelaySeconds.Value}, MAX([EmailSendingItem_Time])), GETDATE()) AS [EmailSendingItem_Time]
	FROM [dbo].[terpEmailSendingItems]
	WHERE [EmailSendingItem_Priority] = {(int)priority}";

			// The anti-join inserts only when the activity has no queue row yet, so repeated calls
			// keep the first entry. The UPDATE still runs and copies the stored queue time onto
			// Activity_DatePendingSend.
			var sql =
$@"
INSERT INTO [dbo].[terpEmailSendingItems]([EmailSendingItem_Activity_ID], [EmailSendingItem_Priority], [EmailSendingItem_Time])
SELECT i.[EmailSendingItem_Activity_ID], i.[EmailSendingItem_Priority], i.[EmailSendingItem_Time]
FROM (
	SELECT 
		{idResolver} AS [EmailSendingItem_Activity_ID],
		{(int)priority} AS [EmailSendingItem_Priority], 
		{currentTime}
	) i
LEFT JOIN [dbo].[terpEmailSendingItems] s ON s.[EmailSendingItem_Activity_ID] = i.[EmailSendingItem_Activity_ID]
WHERE s.[EmailSendingItem_Activity_ID] IS NULL;

UPDATE [terpActivities]
SET [Activity_DatePendingSend] = [EmailSendingItem_Time]
FROM [terpActivities]
JOIN [terpEmailSendingItems] ON [EmailSendingItem_Activity_ID] = [Activity_ID]
WHERE [Activity_ID] = {idResolver}";

			script.AddSQL(sql);
		}

		public void RemoveFromQueue(DBScript script, ItemUniqueId emailId)
		{
			// Uses the numeric Id as given, without the GUID resolver used by AddToQueue and
			// SetImmediately. Activity_DatePendingSend is left untouched.
			script.AddSQL($@"DELETE FROM [terpEmailSendingItems] WHERE [EmailSendingItem_Activity_ID] = {emailId.Id}");
		}

		public void SetImmediately(DBScript script, ItemUniqueId emailId)
		{
			var idResolver = emailId.Id == 0
				? ResolveID.GetResolverString(script, emailId.Guid)
				: emailId.Id.ToString();

			// Moves an existing queue row to Normal priority at the current server time; nothing
			// is inserted when no row exists. Because the second UPDATE uses a LEFT JOIN, an
			// activity with no queue row gets Activity_DatePendingSend set to NULL.
			var sql =
$@"
UPDATE [dbo].[terpEmailSendingItems]
SET 
	[EmailSendingItem_Priority] = {(int)EmailSendingPriority.Normal},
	[EmailSendingItem_Time] = GETDATE()
WHERE [EmailSendingItem_Activity_ID] = {idResolver}

UPDATE [terpActivities]
SET [Activity_DatePendingSend] = [EmailSendingItem_Time]
FROM [terpActivities]
LEFT JOIN [terpEmailSendingItems] ON [EmailSendingItem_Activity_ID] = [Activity_ID]
WHERE [Activity_ID] = {idResolver}";

			script.AddSQL(sql);
		}

		public bool CanSetImmediately(ItemUniqueId emailId)
		{
			// An email with no numeric ID is allowed without querying the queue.
			if (emailId.Id == 0)
			{
				return true;
			}

			// The server time is read in the same query, so the comparison below uses the database
			// clock rather than the client's.
			var sql =
$@"
DECLARE @ServerTime AS DATETIME = GETDATE();

SELECT 
    @ServerTime AS ServerTime,
    [EmailSendingItem_Priority],
    [EmailSendingItem_Time]
FROM [terpEmailSendingItems]
WHERE [EmailSendingItem_Activity_ID] = {emailId.Id}";

			var queueEntry = Portal
				.GetTableNoCacheUpdate(sql)
				.GetTableRows()
				.Select(r => new
				{
					ServerTime = Convert.ToDateTime(r["ServerTime"]), 
					Item = new EmailSendingItemInfo()
					{
						Priority = Convert.ToInt32(r["EmailSendingItem_Priority"]),
						Time = Convert.ToDateTime(r["EmailSendingItem_Time"])
					}
				})
				.FirstOrDefault();

			// Returns true when there is no queue row, when the priority is above 0, or when the
			// scheduled time is still after server time. It returns false only for priority 0 or
			// below whose time has been reached. Example: priority 0, time 09:00 and server time
			// 09:05 give false.
			return queueEntry == null || (queueEntry.Item.Priority > 0 || queueEntry.Item.Time > queueEntry.ServerTime);
		}

		public CanSendResults CanSend(CanSendParameters canSendParameters)
		{
			// To, From and Subject are tested for emptiness before any address format check. CC
			// and BCC get only the format check.
			if (string.IsNullOrEmpty(canSendParameters.EmailTo))
			{
				return CanSendResults.Error(new LocalizableMessage(@"EmptyEmailAddressTo", @"Recipient email address cannot be empty"));
			}

			if (string.IsNullOrEmpty(canSendParameters.EmailFrom))
			{
				return CanSendResults.Error(new LocalizableMessage(@"EmptyEmailFrom", @"Sender email address cannot be empty"));
			}

			if (string.IsNullOrEmpty(canSendParameters.Subject))
			{
				return CanSendResults.Error(new LocalizableMessage(@"EmptyEmailSubject", @"Subject cannot be empty"));
			}

			if (!TextConverter.ValidateEmailAddresses(canSendParameters.EmailTo))
			{
				return CanSendResults.Error(GetEmailAddressValidationError("To", canSendParameters.EmailTo));
			}

			if (!TextConverter.ValidateEmailAddresses(canSendParameters.EmailCc))
			{
				return CanSendResults.Error(GetEmailAddressValidationError("CC", canSendParameters.EmailCc));
			}

			if (!TextConverter.ValidateEmailAddresses(canSendParameters.EmailBcc))
			{
				return CanSendResults.Error(GetEmailAddressValidationError("BCC", canSendParameters.EmailBcc));
			}

			if (!IsUserAuthorizedToSendEmail(canSendParameters.AssignedToUserId, canSendParameters.AssignedToTeamId))
			{
				return CanSendResults.Error(new LocalizableMessage(@"Authorisation", @"User is not authorized to send the email"));
			}

			// Project security on the private dimension requires a project, and a ProjectId of 0
			// counts as none.
			if (canSendParameters.PrivateDimensionId == Nortavex.Business.Constants.Common.Dimensions.SecurityProject.Id && canSendParameters.ProjectId == 0)
			{
				return CanSendResults.Error(new LocalizableMessage(@"InvalidEmailSecurity", @"Email has project security but no project is assigned"));
			}

			// Encryption is refused for a team sender address, and whenever any recipient is
			// listed as unsupported. In that case the error message names those recipients,
			// comma-separated.
			if (canSendParameters.Encrypt)
			{
				if (canSendParameters.IsFromTeamEmailAddress)
				{
					return CanSendResults.Error("Encrypted email cannot be sent from team email address");
				}

				if (canSendParameters.EncryptionNotSupportedRecipients.Any())
				{
					var message = new LocalizableMessage(@"EmailEncryptionNoCertificate",
						@"Email can not be encrypted because some public keys are missings: [{emails}]");

					message.SetString(@"emails", string.Join(@", ", canSendParameters.EncryptionNotSupportedRecipients));

					return CanSendResults.Error(message);
				}
			}

			// Attachment checks need a saved email ID. An email with Id 0 skips both the
			// upload-busy test and the checked-out query.
			if (canSendParameters.EmailUniqueId.Id != 0)
			{
				if (Portal.Application.FileManager.AttachmentManager.IsBusy(canSendParameters.EmailUniqueId.Id))
				{
					return CanSendResults.Error(new LocalizableMessage(@"AttachmentUploading", "Attachment is being uploaded"));
				}

				if (canSendParameters.SearchCheckedOutAttachments)
				{
					// TOP 1 1 stops at the first linked document that has a lock user, since only
					// existence matters.
					var sql =
$@"SELECT TOP 1 1
FROM terpDocuments 
JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID
WHERE DocumentLink_Item_ID = {canSendParameters.EmailUniqueId.Id} AND Document_Lock_User_ID IS NOT NULL";

					if (Portal.GetTable(sql).RowCount > 0)
					{
						return CanSendResults.Error(new LocalizableMessage(@"AttachmentCheckedOut", "One or more attachments are checked out"));
					}
				}
			}

			return CanSendResults.Success();
		}

		/// <summary>
		/// Authorises the user when the email is assigned to them or when they are an admin or API
		/// user. It also authorises them when the email is assigned to no user but to a team they
		/// belong to. A team assignment alongside a user assignment does not count.
		/// </summary>
		private bool IsUserAuthorizedToSendEmail(long assignedToUserId, long assignedToTeamId)
		{
			if (assignedToUserId == Portal.User.ID)
			{
				return true;
			}

			if (Portal.User.IsAdmin || Portal.User.IsAPIUser)
			{
				return true;
			}

			if (assignedToUserId == 0 && assignedToTeamId != 0 && Portal.User.IsTeamMember(assignedToTeamId))
			{
				return true;
			}

			return false;
		}

		private static LocalizableMessage GetEmailAddressValidationError(string recipienttype, string emailaddresses)
		{
			// The recipient type is passed through SetTranslation, while the raw addresses are
			// passed through SetString.
			var message = new LocalizableMessage(@"EmailAddressValidationFailed", @"Email address validation failed for property [{recipienttype}] for value [{emailaddresses}]");

			message.SetTranslation(@"recipienttype", recipienttype);
			message.SetString(@"emailaddresses", emailaddresses);

			return message;
		}
	}
}
