/*
 * Decides whether the main window may close by running three checks in order: other open forms,
 * documents checked out by the current user on this machine, and a running attendance timer. The
 * first check that refuses stops the rest. When the user agrees to check in locked documents, this
 * close is refused and a background task checks them in, then closes the main form itself. A
 * volatile flag shared between that task and the UI path refuses further close attempts while
 * check-in runs.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Activities;
using Nortavex.Business.ERP.Services;
using Nortavex.ObjectModel;
using BW2Browser = OblaTec.BW2Browser;

namespace Nortavex.Business.Common
{
    public class ApplicationService : IApplicationService
    {
        private readonly BW2Browser.Portal portal;
        private readonly IInteractiveContext interactiveContext;
        private volatile bool isCheckInProcessing = false;

        public ApplicationService(BW2Browser.Portal portal, IInteractiveContext interactiveContext)
        {
            this.portal = portal;
            this.interactiveContext = interactiveContext;
            // Resolved once at construction; every later attendance check uses this instance.
            AttendanceService = ContainerFactory.GetItem<IEmployeeAttendanceService>(null);
        }

        private IEmployeeAttendanceService AttendanceService { get; }

        public bool CanClose(BW2Browser.IInteractive interactive, int countOfOpenedOtherForms)
        {
            var canClose = CanCloseDueToOpenedOtherForms(interactive, countOfOpenedOtherForms);
            if (!canClose)
                return canClose;

            canClose = CanCloseDueToCkeckedOutDocuments(interactive);
            if (!canClose)
                return canClose;

            canClose = CanCloseDueToEnabledAttendanceService(interactive);
            return canClose;
        }

        public virtual bool CanCloseDueToEnabledAttendanceService(BW2Browser.IInteractive interactive)
        {
            // Only a running timer prompts, and any answer other than Yes keeps the window open.
            if (AttendanceService.GetEmployeeAttendanceTimeState() == EmployeeAttendanceTimeState.AttendanceTimerRunning)
            {
                var askInformationInfo = new BW2Browser.AskInformationInfo<BW2Browser.YesNoResult>()
                {
                    Message = "AttendanceTimeWarningOnClose",
                    IsExclamation = true,
                    Default = BW2Browser.YesNoResult.Yes
                };
                if (interactive.Ask(askInformationInfo) != BW2Browser.YesNoResult.Yes)
                {
                    return false;
                }
            }

            return true;
        }

        public virtual bool CanCloseDueToOpenedOtherForms(BW2Browser.IInteractive interactive, int countOfOpenedOtherForms)
        {
            // A count of zero or less means nothing else is open, so no prompt is shown.
            if (countOfOpenedOtherForms < 1)
                return true;
            
            // With this registry setting on, the user is only informed and closing is refused
            // without a choice.
            if (Constants.Common.Registry.ProhibitClosingMainWindowIfExistOpenWindows.Value)
            {
                interactive.ShowInformation(new BW2Browser.ShowInformationInfo
                {
                    Title = "Prime", Message = portal.Translation.GetTranslationText("ItemsOpen"),
                    IsExclamation = true
                });
                return false;
            }

            var instruction = new BW2Browser.AskInformationInfo<BW2Browser.YesNoResult>()
            {
                Title = "Prime", Message = portal.Translation.GetTranslationText("CloseOpenItems")
            };
            if (interactive.Ask(instruction) == BW2Browser.YesNoResult.Yes)
                return true;
            return false;
        }

        public virtual bool CanCloseDueToCkeckedOutDocuments(BW2Browser.IInteractive interactive)
        {
            // A check-in started by an earlier close attempt is still running and will close the
            // main form itself when it finishes, so this attempt is refused.
            if (isCheckInProcessing)
            {
                interactive.ShowInformation(new BW2Browser.ShowInformationInfo()
                {
                    Message = "AutoCheckinCheckedoutDocumentsProcessing",
                    Title = "CheckedOutDocumentsTitle",
                    IsExclamation = true
                });
                return false;
            }
            // Only documents outside the recycle bin that are locked by this user from this
            // machine name count; the machine name is escaped for use in LIKE.
            var sql = $@"
    SELECT Document_ID, Document_BOID, Document_Name
    FROM terpDocuments 
    WHERE Document_RecycleBin=0 
    AND Document_Lock_User_ID= {portal.User.ID}
    AND Document_Lock_Computer LIKE {BW2Browser.TextConverter.EscapeSqlLIKE(Environment.MachineName, true, false, false)}";
            var tableCheckedOutDocuments = portal.GetTableNoCacheUpdate(sql);
            if (tableCheckedOutDocuments.RowCount == 0)
                return true;
            var documents = tableCheckedOutDocuments.GetTableRows()
                .Select(r => new ValueTuple<ItemUniqueId, string>(
                    new ItemUniqueId(Convert.ToInt64(r["Document_ID"]), Convert.ToInt64(r["Document_BOID"])), r["Document_Name"].ToString())).ToList();
            var documentList = string.Join(Environment.NewLine, documents.Select(i => i.Item2));
            var replacingTable = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
            // The Documents token in the prompt receives the document names, one per line, and the
            // key is matched ignoring case.
            replacingTable["Documents"] = documentList;

            if (interactive.Ask(new BW2Browser.AskInformationInfo<BW2Browser.YesNoResult>()
            {
                Message = "AskAboutCheckinCheckedoutDocuments", Title = "CheckedOutDocumentsTitle", IsExclamation = true, ReplaceTable = replacingTable
            }) == BW2Browser.YesNoResult.No)
            {
                return false;
            }
            // Any answer but No starts the check-in in the background and still returns false; the
            // form is closed later by that task, not by this call.
            Task.Factory.StartNew(() =>
            {
                AutoCheckInDocuments(documents.Select(i => i.Item1).ToList());
            });
            return false;
        }

        private void AutoCheckInDocuments(IEnumerable<ItemUniqueId> itemUniqueIds)
        {
            interactiveContext.ExecuteAsInteractive(i =>
            {
                // Stays false if any open, check-in or save throws, so the main form is then left
                // open while the busy flag is still cleared.
                var shouldCloseMainForm = false;
                isCheckInProcessing = true;
                try
                {
                    foreach (var itemUniqueId in itemUniqueIds)
                    {
                        var item = portal.OpenItem(itemUniqueId.Id, itemUniqueId.Boid, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
                        try
                        {
                            // Items that are not attachments are skipped, but the finally block
                            // still closes them.
                            if (!(item is BW2Browser.BusinessObjects.AttachmentItem documentItem))
                                continue;
                            documentItem.CheckIn();
                            item.SaveAndClose();
                        }
                        finally
                        {
                            if (item != null && !item.IsClosed)
                                item.Close();
                        }
                    }

                    shouldCloseMainForm = true;
                }
                finally
                {
                    isCheckInProcessing = false;
                    if (shouldCloseMainForm)
                        interactiveContext.CloseMainForm();
                }
            });
        }
    }
}
