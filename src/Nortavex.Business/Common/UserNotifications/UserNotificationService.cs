/*
 * Builds user notifications from NotificationParameters and stores them through the injected
 * repository, resolving the recipient and its language first. Each public method picks a recipient
 * (the current user, or an employee or team read from a registry setting) and passes it to
 * TryCreateNotification. TryCreateNotification hands TryExecute a delegate that calls the matching
 * repository Create overload. TryExecute builds a UserNotificationInfo via CreateNotificationInfo,
 * translating subject and text into the recipient's language number, then runs the delegate.
 * Failures are logged to the static trace source and reported as ItemUniqueId.Empty rather than
 * thrown.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Diagnostics;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Common;
using static Nortavex.Business.Constants.Organization.Objects;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.UserNotifications
{
    /// <summary>
    /// Provides functionality for sending a notification to a user
    /// </summary>
    public class UserNotificationService : IBusinessNotificationService, INotificationService
    {
        /// <summary>
        /// Supplies user language lookups, database queries, the item cache and the current user.
        /// </summary>
        private readonly Portal portal;
        /// <summary>
        /// Persists the built notification info; its Create methods are awaited synchronously.
        /// </summary>
        private readonly IUserNotificationRepository notificationRepository;

        /// <inheritdoc />
        public UserNotificationService(Portal portal, IUserNotificationRepository repository)
        {
            this.portal = portal;

            notificationRepository = repository;
        }

        /// <summary>
        /// Rejects a recipient with a zero Id or Boid, then translates subject and text with the
        /// recipient's language number. A null NotificationTypeId falls back to the system
        /// notification type. The ArgumentException thrown here is caught by TryExecute.
        /// </summary>
        private UserNotificationInfo CreateNotificationInfo(ItemUniqueId recipient, NotificationParameters notificationParameters)
        {
            if (recipient.Id == 0 || recipient.Boid == 0)
            {
                throw new ArgumentException(nameof(recipient));
            }

            int languageNumber = this.GetRecipientLanguageNumber(recipient);

            UserNotificationInfo info = new UserNotificationInfo
            {
                ItemId = notificationParameters.ItemId,
                Subject = LocalizableMessageTranslator.Translate(notificationParameters.Subject, languageNumber),
                Text = LocalizableMessageTranslator.Translate(notificationParameters.Text, languageNumber),
                TypeId = notificationParameters.NotificationTypeId ?? Nortavex.Business.Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                InitiatorName = notificationParameters.Initiator,
                SourceItemId = notificationParameters.SourceItemId,
                PrivateNotificationId = notificationParameters.PrivateDimensionId
            };

            return info;
        }

        /// <summary>
        /// Only employee and team recipients are supported: an employee uses its own user language,
        /// a team the language of one of its people, and any other Boid throws.
        /// </summary>
        private int GetRecipientLanguageNumber(ItemUniqueId recipient)
        {
            if (recipient.Boid == Employee.Id)
            {
                return this.portal.TryGetUserLanguageNumber(recipient.Id);
            }

            if (recipient.Boid == Team.Id)
            {
                return this.GetTeamLanguageNumber(recipient.Id);
            }

            throw new ArgumentException(nameof(recipient));
        }

        /// <summary>
        /// Reads one row joining the team to its members and prefers the team lead's personnel id,
        /// falling back to the member's; for example, lead 0 and member 42 yields user 42's
        /// language. No row, or both ids zero, yields language number 0.
        /// </summary>
        private int GetTeamLanguageNumber(long teamId)
        {
            string query = $@"SELECT TOP 1 Team_Personnel_ID, TeamMember_Personnel_ID
FROM terpTeams
LEFT JOIN terpTeamsMembers ON TeamMember_Team_ID = Team_ID
WHERE Team_ID = {teamId}";
            var employees = this.portal.GetTable(query).GetTableRows().Select(r => new
            {
                TeamLeadId = Convert.ToInt64(r["Team_Personnel_ID"]),
                TeamMemberId = Convert.ToInt64(r["TeamMember_Personnel_ID"]),
            }).FirstOrDefault();

            if (employees == null)
            {
                return 0;
            }

            long specificUserId = employees.TeamLeadId != 0 ? employees.TeamLeadId : employees.TeamMemberId;
            if (specificUserId == 0)
            {
                return 0;
            }

            return this.portal.TryGetUserLanguageNumber(specificUserId);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateNotification(ItemUniqueId recipient, NotificationParameters notificationParameters)
        {
            // Blocks on the asynchronous repository Create so the method can return the new
            // notification's id synchronously.
            return this.TryExecute(recipient, notificationParameters, (info) => this.notificationRepository.Create(info, recipient).GetAwaiter().GetResult());
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateNotification(DBScript dbs, ItemUniqueId recipient, NotificationParameters notificationParameters)
        {
            // Same as the overload above, but passes the caller's DBScript through to the
            // repository's Create overload.
            return this.TryExecute(recipient, notificationParameters, (info) => this.notificationRepository.Create(dbs, info, recipient).GetAwaiter().GetResult());
        }

        /// <summary>
        /// Wraps info creation and the persistence delegate, so an exception from either, including
        /// the ArgumentExceptions for bad recipients, ends in a log entry and an Empty id.
        /// </summary>
        private ItemUniqueId TryExecute(ItemUniqueId recipient, NotificationParameters notificationParameters, Func<UserNotificationInfo, ItemUniqueId> notifyFunc)
        {
            try
            {
                UserNotificationInfo info = this.CreateNotificationInfo(recipient, notificationParameters);
                return notifyFunc(info);
            }
            catch (Exception ex)
            {
                // The detailed message needs a cache lookup and translations, which can fail
                // themselves; the fallback logs the raw recipient id and untranslated parameters
                // instead.
                try
                {
                    ts.Error1(ex, $"Failed to notify recipient. Recipient [{this.portal.Cache.GetItemTextMedium(recipient.Id)}], subject [{LocalizableMessageTranslator.Translate(notificationParameters.Subject)}], message [{LocalizableMessageTranslator.Translate(notificationParameters.Text)}]");
                }
                catch (Exception)
                {
                    ts.Error1(ex, $"Failed to notify recipient. Recipient [{recipient.Id}], subject [{notificationParameters.Subject}], message [{notificationParameters.Text}]");
                }
            }

            // Reached only after a failure; callers test for Empty to detect it.
            return ItemUniqueId.Empty;
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateCurrentUserNotification(NotificationParameters notificationParameters)
        {
            // Uses the logged-in portal user's id, so its Boid decides the language lookup in
            // GetRecipientLanguageNumber.
            return this.TryCreateNotification(this.portal.User.UniqueId, notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateCurrentUserNotification(DBScript dbs, NotificationParameters notificationParameters)
        {
            return this.TryCreateNotification(dbs, this.portal.User.UniqueId, notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateSystemAdministratorNotification(NotificationParameters notificationParameters)
        {
            // The receiver comes from a registry setting treated as an employee id; a zero setting
            // makes CreateNotificationInfo throw, so the call returns Empty.
            return this.TryCreateNotification(new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId, Employee.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateSystemAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters)
        {
            return this.TryCreateNotification(dbs, new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId, Employee.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateFinanceAdministratorNotification(NotificationParameters notificationParameters)
        {
            // Same pattern as the system administrator, but with the financial-processing receiver
            // setting from the connectivity registry.
            return this.TryCreateNotification(new ItemUniqueId(Nortavex.Business.Constants.Connectivity.Registry.FinancialProcessingNotificationReceiverUser.ValueId, Employee.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateFinanceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters)
        {
            return this.TryCreateNotification(dbs, new ItemUniqueId(Nortavex.Business.Constants.Connectivity.Registry.FinancialProcessingNotificationReceiverUser.ValueId, Employee.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateServiceAdministratorNotification(NotificationParameters notificationParameters)
        {
            // The receiver here is a team, so the language comes from GetTeamLanguageNumber rather
            // than from a single user.
            return this.TryCreateNotification(new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.ServiceAdministrationNotificationsReceiverTeam.ValueId, Team.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateServiceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters)
        {
            return this.TryCreateNotification(dbs, new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.ServiceAdministrationNotificationsReceiverTeam.ValueId, Team.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(NotificationParameters notificationParameters)
        {
            // Also a team recipient, read from the customer service portal receiver setting.
            return this.TryCreateNotification(new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.CustomerServicePortalNotificationsReceiverTeam.ValueId, Team.Id), notificationParameters);
        }

        /// <inheritdoc />
        public ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters)
        {
            return this.TryCreateNotification(dbs, new ItemUniqueId(Nortavex.Business.Constants.Common.Registry.CustomerServicePortalNotificationsReceiverTeam.ValueId, Team.Id), notificationParameters);
        }
        
        /// <summary>
        /// Shared by all instances; TryExecute writes its failure entries here through Error1.
        /// </summary>
        private static TraceSource ts = new TraceSource("LegacyTraceSource");
    }
}
