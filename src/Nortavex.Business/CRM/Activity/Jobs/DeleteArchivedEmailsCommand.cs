/*
 * Deletes archived email files listed in the terpDeletedArchivedEmails table, and removes each
 * table row once its file is gone or is no longer worth retrying. OnExecute checks the time frame
 * and the configured archive directory, loads every guid with its schedule date, and passes them
 * to DeleteArchivedEmails. That method works item by item, each in its own database transaction.
 * Files are found under a two-level folder layout derived from the guid. Rows dropped without a
 * successful file delete are collected into one text and sent to system administrators as a single
 * notification at the end of a complete pass.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    public class DeleteArchivedEmailsCommand : JobCommandBase
    {
        private static readonly TraceSource trace = new TraceSource("Connectivity.Mail");
        /// <summary>
        /// Resolved lazily, so the container is asked for the notification service only when a run
        /// has dropped rows to report.
        /// </summary>
        private readonly Lazy<INotificationService> notificationService = new Lazy<INotificationService>(() => ContainerFactory.GetItem<INotificationService>());
        /// <summary>
        /// Number of days after its schedule date during which a failing delete is retried. After
        /// that the row is dropped anyway.
        /// </summary>
        private const int MaxDaysPerDeletionAttempt = 3;

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                // When RescheduleInTimeFrame reports true, the run ends here without touching the
                // archive. The same check is repeated before every item.
                if (RescheduleInTimeFrame())
                    return;

                string serverArchivePath = GetServerArchivePath();

                // A null path means GetServerArchivePath has already reported the error. This
                // early return sets no reschedule interval.
                if (serverArchivePath == null)
                    return;

                string selectSql = "SELECT DeletedArchivedEmail_Email_Guid, DeletedArchivedEmail_ScheduleDate FROM terpDeletedArchivedEmails";

                var guids = Portal.GetTableNoCacheUpdate(selectSql).GetTableRows().Select(row => (row.AsString("DeletedArchivedEmail_Email_Guid"), row.AsDateTime("DeletedArchivedEmail_ScheduleDate"))).ToList();

                if (guids.Count == 0)
                {
                    UpdateJob("There are no items to delete");
                    return;
                }

                DeleteArchivedEmails(serverArchivePath, guids);
                RescheduleFromNow = TimeSpan.FromSeconds(RescheduleInTwoHoursInSeconds);
            }
            catch (BW2CancelledException)
            {
                trace.Information("Delete job has been manually cancelled");
                Status = ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                ErrorText = ex.Message;
                trace.TraceEvent(TraceEventType.Error, 1000, $"Deleting archived emails failed due to an unexpected error: {ex}");
                UpdateJob("Failed", JobNotificationIconID: JobNotificationIcon.ID.Error);
                RescheduleFromNow = TimeSpan.FromSeconds(RescheduleInTwoHoursInSeconds);
            }
        }

        private string GetServerArchivePath()
        {
            string serverArchivePath = Constants.Activities.Registry.ServerArchivePath.Value?.Trim();

            if(serverArchivePath.IsEmpty() || !Directory.Exists(serverArchivePath)) 
            {
                ErrorText = $"Server archive directory {serverArchivePath} does not exist. Archiving operation has been cancelled.";
                trace.TraceEvent(TraceEventType.Error, 1000, ErrorText);
                UpdateJob("Archive directory does not exist", JobNotificationIconID: JobNotificationIcon.ID.Error);

                return null;
            }
            else
                return serverArchivePath;
        }

        /// <summary>
        /// Each item gets its own transactional script, so one row's failure does not affect the
        /// others. A row is deleted from the table when its file was removed, when the file was
        /// already missing, or when its retry window has expired. Otherwise it is kept for the next
        /// run. countFailed counts only exceptions that escape the per-item file handling, such as
        /// those from the database script.
        /// </summary>
        private void DeleteArchivedEmails(string archivePath, List<(string Guid, DateTime ScheduleDate)> needDeleteItemGuids)
        {
            int countFailed = 0;
            int deletedWithErrorCount = 0;
            StringBuilder deletedWithErrorInfo = new StringBuilder();

            for (int i = 0; i < needDeleteItemGuids.Count; i++)
            {
                if (RescheduleInTimeFrame())
                {
                    // Items from this index on are left untouched and their rows stay in the
                    // table, so a later run picks them up again. The message shows the 1-based
                    // position of the first skipped item, and the admin notification is skipped on
                    // this path.
                    UpdateJob($"Deleting archived email stopped at {i + 1}/{needDeleteItemGuids.Count}. Will continue in the next time frame.");
                    return;
                }

                try
                {
                    using (DBScript script = Portal.CreateTransactionalDBScript())
                    {
                        try
                        {
                            DeleteArchivedEmail(archivePath, needDeleteItemGuids[i].Guid); 
                        }
                        catch(FileNotFoundException)
                        {
                            // file could be deleted manually already, so we delete the record
                            deletedWithErrorInfo.AppendLine($"Item: [{needDeleteItemGuids[i].Guid}] was deleted. The file does not exist on the server");
                            deletedWithErrorCount++;
                        }
                        catch (Exception ex)
                        {
                            var (itemGuid, scheduleDate) = needDeleteItemGuids[i];

                            // Example: a row scheduled four days before today gives Date plus 3
                            // equal to yesterday, which is earlier than today, so it is dropped. A
                            // row scheduled three days ago gives today, which is not earlier, so
                            // it is kept for another try.
                            if (scheduleDate.Date.AddDays(MaxDaysPerDeletionAttempt) < DateTime.Today)
                            {
                                // item hasn't been deleted for time frame, so we disregard it
                                deletedWithErrorInfo.AppendLine($"Item: [{needDeleteItemGuids[i].Guid}] was deleted. The days for the deletion attempt have expired");
                                deletedWithErrorCount++;
                            }
                            else
                            {
                                // logged file deleting exception - should be checked out manually
                                trace.Error(ex, $"Item: [{needDeleteItemGuids[i].Guid}] can not be deleted.");

                                // keep the record in the database as we will try to delete it during the next deletion attempt, if any
                                continue;
                            }
                        }

                        // Single quotes in the guid are doubled so the value fits inside the SQL
                        // string literal. The DELETE runs only when the file step succeeded or was
                        // given up on. The retry path leaves the iteration through continue above,
                        // which also skips the progress update below.
                        script.AddSQL($"DELETE FROM terpDeletedArchivedEmails WHERE DeletedArchivedEmail_Email_Guid = '{needDeleteItemGuids[i].Guid?.Replace("'", "''")}'");
                        
                        script.Execute();
                    }
                }
                catch (Exception ex)
                {
                    // exception caused by database script execution - should be checked out manualy
                    trace.Error(ex, $"Failed to delete an email from archive");
                    countFailed++;
                }

                UpdateJob($"Deleting archived email {i + 1}/{needDeleteItemGuids.Count} failed count: {countFailed}");
            }

            UpdateJob($"Deleting archived emails finished. Failed count: {countFailed}");
            NotifyAdminIfHasDeletedItems(deletedWithErrorInfo.ToString(), deletedWithErrorCount);
        }

        private void DeleteArchivedEmail(string serverArchivePath, string itemGuid)
        {
            string fileName = GetArchivedEmailPath(serverArchivePath, itemGuid);

            FileInfo fileInfo = new FileInfo(fileName);

            // A missing file becomes a FileNotFoundException, which DeleteArchivedEmails treats as
            // already deleted, and it still removes the row.
            if (!fileInfo.Exists)
                throw new FileNotFoundException($"Archived Email for guid [{itemGuid}] is not found. Delete failed");

            fileInfo.Delete();
        }

        private string GetArchivedEmailPath(string exportPath, string itemGuid)
        {
            // A null or empty guid throws here. DeleteArchivedEmails catches this with other
            // errors, so such a row is retried until its window expires.
            if (string.IsNullOrEmpty(itemGuid))
                throw new ArgumentException("Email guid cannot be null in order to get item path in the archive.");

            // Example: guid "abcdef" under archive path P maps to P/ab/c/abcdef.eml. A guid
            // shorter than three characters makes Substring throw, and that is handled like the
            // empty case.
            string subFolderOne = itemGuid.Substring(0, 2);
            string subFolderTwo = itemGuid.Substring(2, 1);

            return Path.Combine(exportPath, $"{subFolderOne}{Path.DirectorySeparatorChar}{subFolderTwo}{Path.DirectorySeparatorChar}{itemGuid}.eml");
        }

        private void NotifyAdminIfHasDeletedItems(string deletedEmailsInfo, int countDeletedWithError)
        {
            // Nothing is sent when no row was dropped without a successful file delete. The count
            // goes into the subject and the collected lines go into the body.
            if (deletedEmailsInfo.IsEmpty())
                return;

            LocalizableMessage subject = new LocalizableMessage("ArchiveEmailsDeleteNotifySubject");
            subject.SetInt32("count", countDeletedWithError);

            LocalizableMessage body = new LocalizableMessage("ArchiveEmailsDeleteNotifyText");
            body.SetString("items", deletedEmailsInfo);

            notificationService.Value.TryCreateSystemAdministratorNotification(new NotificationParameters(
                                                                        ItemUniqueId.Empty,
                                                                        subject,
                                                                        body,
                                                                        Business.Constants.Common.Dimensions.UserNotificationTypeArchivedEmailDeleteWithError.Id,
                                                                        "DeleteArchivedEmailsCommand")
                                                                        );
        }
    }
}
