/*
 * Builds an email view from one raw data row. It copies the sender and recipients, takes Cc and
 * Bcc from the stored headers, and reads the privacy flag and message id. Follow-up state and
 * folder are derived from the status dimension. TryCreate returns null unless the row's Boid is
 * the email object.
 */
using System.Collections.Generic;
using Nortavex.Business.CRM.Activity;
using OblaTec.BusinessSuite.Activities;
using Nortavex.Connector.Portal.Enums;
using static Nortavex.Business.Constants.Activities;

namespace Nortavex.Connector.Portal
{
    public class PortalEmail : PortalActivityItem
    {
        /// <summary>
        /// Maps each known status dimension to a folder. The completed and open variants of inbox
        /// share one folder, as do those of sent.
        /// </summary>
        private readonly IDictionary<long, EmailFolder> mapStatusFolder = new Dictionary<long, EmailFolder>
            {
                {Dimensions.EmailStatusInboxCompleted.Id, EmailFolder.Inbox},
                {Dimensions.EmailStatusInbox.Id, EmailFolder.Inbox},
                {Dimensions.EmailStatusToBeSent.Id, EmailFolder.Outbox},
                {Dimensions.EmailStatusSent.Id, EmailFolder.Sent},
                {Dimensions.EmailStatusSentCompleted.Id, EmailFolder.Sent},
                {Dimensions.EmailStatusDraft.Id, EmailFolder.Draft}
            };

        protected PortalEmail(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            From = rawDataBase.GetStringRemoveInvalidChars("Activity_From");
            To = rawDataBase.GetStringRemoveInvalidChars("Activity_To");
            Bcc = EmailBase.ExtractHeaderBcc(rawDataBase.GetStringRemoveInvalidChars("Activity_Headers"));
            // Cc and Bcc are both parsed out of the same headers column, which is read and cleaned
            // again for each call.
            Cc = EmailBase.ExtractHeaderCc(rawDataBase.GetStringRemoveInvalidChars("Activity_Headers"));

            var statusDimensionId = rawDataBase.GetLong("Activity_Status_Dimension_ID");
            // Follow-up counts as complete only for the two completed statuses, inbox-completed
            // and sent-completed.
            FollowUpComplete = statusDimensionId == Dimensions.EmailStatusInboxCompleted.Id ||
                               statusDimensionId == Dimensions.EmailStatusSentCompleted.Id;

            DeliverAsPrivate = rawDataBase.GetBoolean("Activity3_DeliverAsPrivate");
            MessageId = rawDataBase.GetString("Activity_UID");

            // The dictionary indexer throws KeyNotFoundException for a status dimension that is
            // not in the map, so construction fails for such a row.
            Folder = mapStatusFolder[statusDimensionId];
        }

        public string From { get; private set; }
        public string To { get; private set; }
        public string Cc { get; private set; }
        public string Bcc { get; private set; }
        public bool FollowUpComplete { get; private set; }
        public bool DeliverAsPrivate { get; private set; }
        public string MessageId { get; private set; }
        public EmailFolder Folder { get; private set; }

        public static PortalEmail TryCreate(PortalRawDataBase rawDataBase)
        {
            if (rawDataBase.Boid != Objects.Email.Id)
            {               
                return null;
            }
            
            return new PortalEmail(rawDataBase);
        }

        public override string ToString()
        {
            return $"Email [{Subject}] from [{From}] to [{To}], id [{Id}]";
        }
    }
}
