/*
 * Turns a mailto pickup file into a new e-mail activity. The parsed recipient, Cc, Bcc, subject
 * and body are copied into the email's properties, and the email is saved. The listed files are
 * then attached in one transactional database script. Last, the email is shown with its document
 * page expanded.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.IO;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Documents;
using Nortavex.Utils;

namespace Nortavex.Business.ProtocolHandling
{
    internal class MailToHandlingService : FilePickupProtocolHandlingService, IMailToHandlingService
    {
        public MailToHandlingService(Portal portal)
            : base(portal)
        {
        }

        protected override bool IsClearOnStart => true;

        protected override string FileExtension => "mailto";

        protected override void PickupFile(IApplicationContext context, string fileName)
        {
            var mailTo = EMailIntegration.GetEMail(fileName);

            var email = Portal.CreateEmail(mailTo.ToEmailAddress, null) as Email;

            if (!mailTo.CCEmailAddress.IsEmpty())
            {
                email.Properties["Runtime_Cc"].ManagedValue = mailTo.CCEmailAddress;
            }

            if (!mailTo.BCCEmailAddress.IsEmpty())
            {
                email.Properties["Runtime_Bcc"].ManagedValue = mailTo.BCCEmailAddress;
            }

            email.Properties["Activity_Subject"].ManagedValue = mailTo.Subject;

            if (!mailTo.Body.IsEmpty())
            {
                // The body is merged into the current remarks text through InsertIntoEmailText,
                // with a leading newline. It does not replace the remarks.
                email.Properties["Activity_Remarks"].ManagedValue = EMailIntegration.InsertIntoEmailText(email.Properties["Activity_Remarks"].ValueAsString, Environment.NewLine + mailTo.Body);
            }

            // CreateAttachment below takes email.ID, so the email is saved before the attachment
            // script is built.
            email.Save();

            email.Recipients.ClearAll();

            using (var script = Portal.CreateDBScript())
            {
                script.AddBeginTransaction();
                script.AddCommitAllTransactionsOnExecute();

                var documentService = ContainerFactory.GetItem<IDocumentService>();
                foreach (var file in mailTo.Files)
                {
                    // Listed files that are not on disk are skipped, so one missing file does not
                    // stop the other attachments.
                    if (!File.Exists(file)) continue;

                    documentService.CreateAttachment(script, email.ID, file, 0L, null, null, false);
                }

                // All attachments are written in this single execution, which commits the
                // transaction begun above.
                script.Execute();
            }

            email.ShowWithExpandDocumentPage();
        }
    }
}
