/*
 * Manages one campaign target: the link between a campaign and exactly one account (optionally
 * narrowed to a contact), employee or campaign subscriber, together with its subscription
 * lifecycle. The public subscription actions, the save hooks and the conversion and deactivation
 * methods all change status through SetSubscriptionStatus. That method writes the four start and
 * end dates, the status, its change time and the initiator together. On save, OnBeforeSave
 * auto-starts new items, blocks relation edits and validates dates, relation shape and license
 * count. OnSaveInternal then adds subscription events and log rows to the same DB script. Campaign
 * settings come from the parent Campaign or a query and are cached per instance. Static loaders
 * serve targets that are not open as items.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents;
using Nortavex.Business.Common;
using Nortavex.Controls;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTarget : BusinessSuiteBase
    {
        /// <summary>
        /// Module identifier passed to the license checker to read how many confirmed campaign
        /// targets the license allows.
        /// </summary>
        private const int CampaignsModuleId = 45;

        /// <summary>
        /// Relations of which only one may be set; choosing one in OnPropertyChanged clears the
        /// other two. The contact is not listed because it is an addition to an account, so it is
        /// kept when another primary relation is chosen.
        /// </summary>
        private static readonly List<string> primaryRelationPropertyNames = new List<string>{
            "CampaignTarget_Personnel_ID",
            "CampaignTarget_CampaignSubscriber_ID",
            "CampaignTarget_Account_ID"
        };

        /// <summary>
        /// Every relation property, contact included; used to recompute the Active flag, to reject
        /// relation changes on saved targets and to make those properties read-only.
        /// </summary>
        private static readonly List<string> allRelationPropertyNames = new List<string>{
            "CampaignTarget_Personnel_ID",
            "CampaignTarget_CampaignSubscriber_ID",
            "CampaignTarget_Account_ID",
            "CampaignTarget_AccountContact_ID"
        };

        /// <summary>
        /// When true, OnSaveInternal does not queue started or ended events even though the dates
        /// changed; the subscription log row is still written.
        /// ChangeCampaignTargetSubscriptionConfirmationType and Deactivate(true) set it.
        /// </summary>
        private bool suppressSubscriptionEvents = false;

        /// <summary>
        /// Yields 0 while the project property holds a ResolveID placeholder, so GetCampaignData
        /// and OnCreate treat the target as having no saved campaign.
        /// </summary>
        public long CampaignId
        {
            get
            {
                // Resolve ID can be returned by business suite, but shouldn't be used
                return Properties["CampaignTarget_Project_ID"].Value is ResolveID
                    ? default
                    : Properties["CampaignTarget_Project_ID"].ValueAsInt64;
            }
        }

        private DateTime? StartDate
        {
            get { return Properties["CampaignTarget_DateStart"].ValueAsNullableDateTime; }
            set { Properties["CampaignTarget_DateStart"].Value = value; }
        }

        private DateTime? StartConfirmationDate
        {
            get { return Properties["CampaignTarget_DateStartConfirmed"].ValueAsNullableDateTime; }
            set { Properties["CampaignTarget_DateStartConfirmed"].Value = value; }
        }

        private DateTime? EndDate
        {
            get { return Properties["CampaignTarget_DateEnd"].ValueAsNullableDateTime; }
            set { Properties["CampaignTarget_DateEnd"].Value = value; }
        }

        private DateTime? EndConfirmationDate
        {
            get { return Properties["CampaignTarget_DateEndConfirmed"].ValueAsNullableDateTime; }
            set { Properties["CampaignTarget_DateEndConfirmed"].Value = value; }
        }
        
        /// <summary>
        /// Kept in step with the related item's active flag by OnPropertyChanged; starting a
        /// subscription, repeating a confirmation and requesting a token all require it.
        /// </summary>
        private bool SubscriberIsActive { get { return Properties["CampaignTarget_Active"].ValueAsBoolean;} }

        public CampaignTargetSubscriptionStatus SubscriptionStatus => (CampaignTargetSubscriptionStatus)
            Properties["CampaignTarget_SubscriptionStatus"].ValueAsInt32;

        public long TargetStatusId
        {
            get { return Properties["CampaignTarget_Status_Dimension_ID"].ValueAsInt64; }
            set { Properties["CampaignTarget_Status_Dimension_ID"].Value = value; }
        }
        
        /// <summary>
        /// Managed property added in OnCreate from the campaign's newsletter flag; the confirm and
        /// token actions require it.
        /// </summary>
        public bool IsNewsLetterCampaign => Properties["Project_IsNewsLetter"].ValueAsBoolean;

        /// <summary>
        /// Immutable snapshot of the campaign settings that the subscription logic and the queued
        /// events need, built either from the in-memory parent Campaign or from a terpProjects row.
        /// </summary>
        private class CampaignData
        {
            public CampaignData(string name, string remarks, CampaignSubscriptionType subscriptionType, bool isNewsletter)
            {
                Name = name;
                Remarks = remarks;
                SubscriptionType = subscriptionType;
                IsNewsletter = isNewsletter;
            }

            public string Name { get; }
            public string Remarks { get; }
            public CampaignSubscriptionType SubscriptionType { get; }
            public bool IsNewsletter { get; }
        }

        /// <summary>
        /// Each status fixes which dates are set. Confirmed keeps an existing start date and stamps
        /// the confirmation; Pending restarts at now and clears confirmation and end. The two
        /// cancellation cases touch only the end dates and leave the start dates. Example: a double
        /// opt-in start at 09:00 confirmed at 10:00 ends with StartDate 09:00 and
        /// StartConfirmationDate 10:00. Status, change time and initiator are written last, and
        /// OnSaveInternal reads them for the log. An unknown value throws before any property is
        /// written.
        /// </summary>
        private void SetSubscriptionStatus(CampaignTargetSubscriptionStatus value, string initiator)
        {
            // One timestamp for every field, so equal start and confirmation dates pass the strict
            // ordering checks in AssertSubscriptionStatusValid.
            var now = DateTime.Now;

            switch (value)
            {
                case CampaignTargetSubscriptionStatus.SubscriptionConfirmed:
                    this.StartDate = this.StartDate ?? now;
                    this.StartConfirmationDate = now;
                    // End dates are cleared because both subscription statuses require no end date
                    // in AssertSubscriptionStatusValid.
                    this.EndDate = null;
                    this.EndConfirmationDate = null;
                    break;
                case CampaignTargetSubscriptionStatus.SubscriptionPending:
                    this.StartDate = now;
                    this.StartConfirmationDate = null;
                    this.EndDate = null;
                    this.EndConfirmationDate = null;
                    break;
                case CampaignTargetSubscriptionStatus.CancellationConfirmed:
                    // A pending cancellation keeps its original end date when it is confirmed.
                    this.EndDate = this.EndDate ?? now;
                    this.EndConfirmationDate = now;
                    break;
                case CampaignTargetSubscriptionStatus.CancellationPending:
                    this.EndDate = now;
                    this.EndConfirmationDate = null;
                    break;
                default:
                    throw new ArgumentException();
            }

            this.Properties["CampaignTarget_SubscriptionStatus"].Value = (int) value;
            this.Properties["CampaignTarget_DateSubscriptionStatusChanged"].Value = now;
            this.Properties["CampaignTarget_SubscriptionStatusChangeInitiator"].Value = initiator;
        }

        /// <summary>
        /// Filled lazily by GetCampaignData and reused for the rest of this instance's life.
        /// </summary>
        private CampaignData loadedCampaignData;

        /// <summary>
        /// When true, OnBeforeSave lets the relation properties of an already saved target change.
        /// </summary>
        public bool IsExecuteMoveRelation { get; set; } = false;

        /// <summary>
        /// Rejects 0 up front. Single() throws unless exactly one project row matches the id.
        /// </summary>
        private static CampaignData LoadCampaignData(Portal portal, long campaignId)
        {
            if (campaignId == 0)
            {
                throw new ArgumentException("campaignId");
            }

            var query = $@"SELECT Project_Name, Project_Remarks, Project_CampaignSubscriptionType, Project_IsNewsletter
FROM terpProjects
WHERE Project_ID = {campaignId}";

            var reader = portal.GetTableNoCacheUpdate(query);

            return reader.GetTableRows()
                .Select(r => new CampaignData(
                    name: r.AsString("Project_Name"),
                    remarks: r.AsString("Project_Remarks"),
                    subscriptionType: (CampaignSubscriptionType) r.AsInt32("Project_CampaignSubscriptionType"),
                    isNewsletter: r.AsBoolean("Project_IsNewsletter")))
                .Single();
        }

        /// <summary>
        /// Prefers the in-memory parent Campaign, so that unsaved edits to its name, remarks or
        /// subscription type are used. It falls back to a database read by CampaignId. Because
        /// CampaignId is 0 for a ResolveID placeholder, a new target of an unsaved campaign must be
        /// opened under that campaign.
        /// </summary>
        private CampaignData GetCampaignData()
        {
            if (this.loadedCampaignData is null)
            {
                if (this.Parent is Campaign campaign)
                {
                    this.loadedCampaignData = new CampaignData(
                        campaign.Name, 
                        campaign.Properties["Project_Remarks"].ValueAsString,
                        campaign.CampaignSubscriptionType,
                        campaign.IsNewsletter);
                }
                else if (this.CampaignId != 0)
                {
                    this.loadedCampaignData = LoadCampaignData(this.Portal, this.CampaignId);
                }
                else
                {
                    throw new InvalidOperationException("Campaign target should be modified in the context of a campaign");
                }
            }

            return this.loadedCampaignData;
        }

        /// <summary>
        /// Shape rules: a contact requires an account, and exactly one of account, employee or
        /// subscriber is set. Example: account plus contact passes; employee plus subscriber fails
        /// the second rule; a contact alone fails the first.
        /// </summary>
        private void AssertCampaignTargetTypeValid()
        {
            var employeeProperty = Properties["CampaignTarget_Personnel_ID"];
            var companyProperty = Properties["CampaignTarget_Account_ID"];
            var contactProperty = Properties["CampaignTarget_AccountContact_ID"];
            var subscriberProperty = Properties["CampaignTarget_CampaignSubscriber_ID"];

            if (!contactProperty.IsEmpty && companyProperty.IsEmpty)
            {
                throw new InvalidOperationException("Campaign target has a contact but no account");
            }
            if (!BooleanHelper.OnlyOneIsTrue(!companyProperty.IsEmpty, !employeeProperty.IsEmpty, !subscriberProperty.IsEmpty))
            {
                throw new LocalizableException(
                    "CampaignTargetTypeInvalid",
                    "Campaign target should have exactly one relation: account, employee or subscriber");
            }
        }

        /// <summary>
        /// Runs only when this edit changed the status to SubscriptionConfirmed and the target is
        /// active. A limit of int.MaxValue means no limit. For a positive limit, it counts other
        /// active targets that are SubscriptionConfirmed or CancellationPending. A limit of zero or
        /// less skips the count and throws.
        /// </summary>
        private void AssertCampaignTargetLicenseThreshold()
        {
            if (!Properties["CampaignTarget_SubscriptionStatus"].HasChanged ||
                (CampaignTargetSubscriptionStatus) this.Properties["CampaignTarget_SubscriptionStatus"].ValueAsInt32 != CampaignTargetSubscriptionStatus.SubscriptionConfirmed ||
                !this.Properties["CampaignTarget_Active"].ValueAsBoolean)
            {
                return;
            }

            var campaignTargetLicenseLimit = ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(CampaignsModuleId);

            if (campaignTargetLicenseLimit == int.MaxValue)
            {
                return;
            }

            if (campaignTargetLicenseLimit > 0)
            {
                // Excludes this row when it is already saved, so re-confirming a target is not
                // counted against itself; a new item has ID 0 and no row yet.
                var filterOutItself = this.ID == 0 ? string.Empty : $" AND CampaignTarget_ID <> {this.ID}";

                var query = $@"SELECT COUNT(1) FROM terpCampaignTargets
WHERE CampaignTarget_Active = 1
AND CampaignTarget_SubscriptionStatus IN ({(int) CampaignTargetSubscriptionStatus.SubscriptionConfirmed},{(int) CampaignTargetSubscriptionStatus.CancellationPending})
{filterOutItself}";

                // Example with a limit of 50: 49 other counted targets passes, 50 reaches the
                // throw below.
                if ((int) Portal.GetSQLValue(query) < campaignTargetLicenseLimit)
                {
                    // Threshold not breached
                    return;
                }
            }

            throw new LocalizableException("ReachedMaximumNumberOfCampaignTargets", "Reached maximum number of licensed campaign targets");
        }

        /// <summary>
        /// Refused for inactive subscribers and for targets already pending or confirmed, so it
        /// restarts only from the two cancellation statuses.
        /// </summary>
        [CallableAction(CallableActionMode.OpenForWrite | CallableActionMode.None)]
        public void StartSubscription()
        { 
            if (!this.SubscriberIsActive)
                throw new InvalidOperationException("Subscriber is inactive");
            if (SubscriptionStatus == CampaignTargetSubscriptionStatus.SubscriptionPending ||
                SubscriptionStatus == CampaignTargetSubscriptionStatus.SubscriptionConfirmed)
            {
                throw new InvalidOperationException(string.Format("Campaign target is status {0} cannot be started", SubscriptionStatus));
            }

            StartSubscriptionInner();
        }

        /// <summary>
        /// DoubleOptIn campaigns start as pending and wait for confirmation; others are confirmed
        /// immediately. This does no status checks because OnBeforeSave also calls it for every new
        /// item.
        /// </summary>
        private void StartSubscriptionInner()
        {
            var campaignData = this.GetCampaignData();

            SetSubscriptionStatus(
                campaignData.SubscriptionType == CampaignSubscriptionType.DoubleOptIn
                    ? CampaignTargetSubscriptionStatus.SubscriptionPending
                    : CampaignTargetSubscriptionStatus.SubscriptionConfirmed,
                Portal.User.DisplayName);
        }

        /// <summary>
        /// Accepts any status as long as a start date exists. From a cancellation status,
        /// confirming clears the end dates through SetSubscriptionStatus.
        /// </summary>
        public void ConfirmStartSubscription(string initiator)
        {
            if (!this.IsNewsLetterCampaign)
            {
                throw new InvalidOperationException("Subscription actions are available only for campaings with IsNewsletter flag");
            }
            if (this.StartDate == null)
            {
                throw new InvalidOperationException("Subscription needs to be started to be confirmed");
            }
            SetSubscriptionStatus(CampaignTargetSubscriptionStatus.SubscriptionConfirmed, initiator);
        }

        /// <summary>
        /// A pending subscription expires into a confirmed cancellation, with the end date set to
        /// now and the start dates kept. A pending cancellation expires back into a confirmed
        /// subscription, with its end dates cleared. Any other status throws.
        /// </summary>
        public void ExpirePendingConfirmation()
        {
            if (this.SubscriptionStatus == CampaignTargetSubscriptionStatus.SubscriptionPending)
            {
                SetSubscriptionStatus(CampaignTargetSubscriptionStatus.CancellationConfirmed, Portal.User.DisplayName);
            }
            else if (this.SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationPending)
            {
                // Saved first because SetSubscriptionStatus would stamp a new confirmation date;
                // restoring both keeps the original subscription period intact.
                var startDate = this.StartDate;
                var startConfirmationDate = this.StartConfirmationDate;
                SetSubscriptionStatus(CampaignTargetSubscriptionStatus.SubscriptionConfirmed, Portal.User.DisplayName);
                this.StartDate = startDate;
                this.StartConfirmationDate = startConfirmationDate;
            }
            else
            {
                throw new InvalidOperationException("Only pending subscription can expire");
            }
        }

        /// <summary>
        /// Refused only when a cancellation is already pending or confirmed. DoubleOptIn campaigns
        /// wait for confirmation of the cancellation, and others cancel immediately. Neither the
        /// active flag nor the newsletter flag is checked here.
        /// </summary>
        [CallableAction(CallableActionMode.OpenForWrite | CallableActionMode.None)]
        public void EndSubscription()
        {
            if (SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationPending ||
                SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationConfirmed)
            {
                throw new InvalidOperationException(string.Format("Campaign target is status {0} cannot be cancelled", SubscriptionStatus));
            }

            var campaignData = this.GetCampaignData();

            SetSubscriptionStatus(
                campaignData.SubscriptionType == CampaignSubscriptionType.DoubleOptIn
                    ? CampaignTargetSubscriptionStatus.CancellationPending
                    : CampaignTargetSubscriptionStatus.CancellationConfirmed,
                Portal.User.DisplayName);
        }

        public void ConfirmEndSubscription(string initiator)
        {
            if (!this.IsNewsLetterCampaign)
            {
                throw new InvalidOperationException("Subscription actions are available only for campaings with IsNewsletter flag");
            }
            if (this.EndDate == null)
            {
                throw new InvalidOperationException("Subscription needs to be ended to be confirmed");
            }
            SetSubscriptionStatus(CampaignTargetSubscriptionStatus.CancellationConfirmed, initiator);
        }

        /// <summary>
        /// Re-sends the request for the current pending step without changing the item.
        /// QueueSubscriptionEvent sends an ended event for CancellationPending and a started event
        /// for SubscriptionPending.
        /// </summary>
        [CallableAction(CallableActionMode.OpenForWrite)]
        public void RepeatConfirmationRequest()
        {
            if (!this.SubscriberIsActive)
                throw new InvalidOperationException("Subscriber is inactive");
            if (SubscriptionStatus != CampaignTargetSubscriptionStatus.CancellationPending && 
                SubscriptionStatus != CampaignTargetSubscriptionStatus.SubscriptionPending)
            {
                throw new InvalidOperationException($"Wrong status for requesting confirmation {SubscriptionStatus}");
            }

            // Uses its own transactional script because no item save runs here; Execute commits
            // the queued event.
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                QueueSubscriptionEvent(dbs, this.LoadCampaignTargetData(), this.GetCampaignData());
                dbs.Execute();
            }
        }


        /// <summary>
        /// Queues a token request for the resolved subscriber and its email, computed from the
        /// current relation properties.
        /// </summary>
        [CallableAction(CallableActionMode.OpenForWrite)]
        public void RequestSubscriptionToken()
        {
            if (!this.SubscriberIsActive)
                throw new InvalidOperationException("Subscriber is inactive.");
            if (!this.IsNewsLetterCampaign)
            {
                throw new InvalidOperationException("Subscription token can only be requested for campaigns with IsNewsletter flag");
            }

            var campaignTargetData = this.LoadCampaignTargetData();

            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                ContainerFactory.GetItem<ICampaignTargetEventService>().QueueSubscriptionTokenRequestedToDBScript(
                    dbs, 
                    campaignTargetData.SubscriberUniqueId, 
                    campaignTargetData.Email
                    );
                dbs.Execute();
            }
        }

        /// <summary>
        /// Checks date ordering first, then whether the dates fit the status. Comparisons with a
        /// null nullable DateTime are false, so several checks only fire when both dates are set.
        /// Example: start 10:00 and confirmation 09:00 fails the first check.
        /// </summary>
        private void AssertSubscriptionStatusValid()
        {
            if (this.StartConfirmationDate != null && (this.StartDate == null || this.StartDate > this.StartConfirmationDate))
            {
                throw new InvalidOperationException($"Start confirmation date {this.StartConfirmationDate:g} should be greater than start date {this.StartDate:g}");
            }
            if (this.EndDate != null && (this.StartDate == null || this.StartDate > this.EndDate))
            {
                throw new InvalidOperationException($"Start date {this.StartDate:g} should be less than end date {this.EndDate:g}");
            }
            // Both sides must be set for this to be true; a missing end date passes.
            if (this.StartConfirmationDate > this.EndDate)
            {
                throw new InvalidOperationException($"Start confirmation date {this.StartConfirmationDate:g} should be less than end date {this.EndDate:g}");
            }
            if (this.EndConfirmationDate != null 
                && (this.EndDate == null || this.EndDate > this.EndConfirmationDate))
            {
                throw new InvalidOperationException($"End confirmation date {this.EndConfirmationDate:g} should be greater than end date {this.EndDate:g}");
            }

            switch (this.SubscriptionStatus)
            {
                case CampaignTargetSubscriptionStatus.SubscriptionConfirmed:
                case CampaignTargetSubscriptionStatus.SubscriptionPending:
                    if (this.StartDate == null || this.EndDate != null)
                    {
                        throw new InvalidOperationException($"{this.SubscriptionStatus} requires start and no end date");
                    }
                    break;
                case CampaignTargetSubscriptionStatus.CancellationConfirmed:
                case CampaignTargetSubscriptionStatus.CancellationPending:
                    // Passes when both dates are set or both are missing.
                    if ((this.StartDate == null) != (this.EndDate == null))
                    {
                        throw new InvalidOperationException($"{this.SubscriptionStatus} requires start and end date");
                    }
                    break;
            }
        }

        /// <summary>
        /// Fills the status list from the enum, using the given prefix for the item captions. It
        /// then adds the managed newsletter flag. When CampaignId is 0 the flag is false without
        /// calling GetCampaignData, which would otherwise throw when there is neither a parent nor
        /// an id.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            Properties["CampaignTarget_SubscriptionStatus"]
                .SetListItemsFromEnum(typeof(CampaignTargetSubscriptionStatus), "CampaignTargetSubscriptionStatus_");

            Properties.Add(
                    "Project_IsNewsLetter",
                    BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
                .ManagedValue = this.CampaignId == 0 ? false : this.GetCampaignData().IsNewsletter;
        }

        /// <summary>
        /// Keeps the one-primary-relation rule while editing and refreshes Active from the newly
        /// chosen item. Empty values are ignored, so clearing a relation neither clears others nor
        /// recomputes Active.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            // when selecting a new main relation
            if (!sender.IsEmpty && primaryRelationPropertyNames.Contains(sender.Name, StringComparer.InvariantCultureIgnoreCase))
            {
                // clear other relations
                primaryRelationPropertyNames.ForEach(propertyName =>
                {
                    if (!string.Equals(propertyName, sender.Name, StringComparison.InvariantCultureIgnoreCase))
                    {
                        Properties[propertyName].ManagedValue = null;
                    }
                });
            }

            if (allRelationPropertyNames.Contains(sender.Name, StringComparer.InvariantCultureIgnoreCase) && !sender.IsEmpty)
            {
                Properties["CampaignTarget_Active"].ManagedValue = CalculateSubscriberIsActive();
            }
        }

        /// <summary>
        /// Order matters here. A new item is started first so that its dates and status exist
        /// before validation. The relation lock then applies to saved items. The three asserts run
        /// last, and the license check sees the status set by the auto start as changed.
        /// </summary>
        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            if (this.ID == 0)
            {
                // automatically starts item
                StartSubscriptionInner();
            }

            if (this.ID != 0)
            {
                allRelationPropertyNames.ForEach((propertyName) =>
                {
                    // IsExecuteMoveRelation is the only way to let relation changes through on a
                    // saved target.
                    if (Properties[propertyName].HasChanged && !IsExecuteMoveRelation)
                        throw new InvalidOperationException(propertyName + " cannot be changed in an existing campaign target");
                });
            }

            AssertSubscriptionStatusValid();
            AssertCampaignTargetTypeValid();
            AssertCampaignTargetLicenseThreshold();
        }

        /// <summary>
        /// Resolves the related item, preferring a contact over its account, and maps its business
        /// object id to a target type. It reads that item's active flag from the portal cache.
        /// Subscribers count as always active, and any other type throws.
        /// </summary>
        private bool CalculateSubscriberIsActive()
        {
            var relatedItemUniqueId = GetRelatedItemUniqueId(Portal);
            var type = CampaignTargetTypeExtensions.ConvertRelatedItemToCampaignTargetType(relatedItemUniqueId.Boid);
            if (type == CampaignTargetType.AccountContact)
            {
                return Portal.Cache.GetItemBoolean(relatedItemUniqueId.Id, "[{AccountContact_Active}]");
            }
            if (type == CampaignTargetType.Account)
            {
                return Portal.Cache.GetItemBoolean(relatedItemUniqueId.Id, "[{Account_Active}]");
            }
            if (type == CampaignTargetType.Employee)
            {
                return Portal.Cache.GetItemBoolean(relatedItemUniqueId.Id, "[{Personnel_Active}]");
            }
            if (type == CampaignTargetType.CampaignSubscriber)
            {
                return true;
            }
            throw new ArgumentException(string.Format("Unsupported subscriber type [{0}]", relatedItemUniqueId.Boid));
        }

        /// <summary>
        /// Appends to the same script as the item's own save, so events and log rows commit with
        /// it. An event is queued when a start or end date changed, unless suppressed. A log row is
        /// added whenever the status changed.
        /// </summary>
        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            if (!this.suppressSubscriptionEvents)
            {
                if (Properties["CampaignTarget_DateStart"].HasChanged ||
                    Properties["CampaignTarget_DateEnd"].HasChanged)
                {
                    QueueSubscriptionEvent(dbs, this.LoadCampaignTargetData(), this.GetCampaignData());
                }
            }

            if (Properties["CampaignTarget_SubscriptionStatus"].HasChanged)
            {
                AddToSubscriptionLog(dbs, this.UniqueId, this.SubscriptionStatus, Properties["CampaignTarget_SubscriptionStatusChangeInitiator"].ValueAsString);
            }
        }

        /// <summary>
        /// A new target has Id 0, so the resolver string makes the script use the id generated for
        /// its Guid earlier in the same script. The initiator goes through CDBStr.
        /// </summary>
        public static void AddToSubscriptionLog(DBScript dbs, ItemUniqueId targetId, CampaignTargetSubscriptionStatus status, string initiator)
        {
            dbs.AddSQL($@"INSERT INTO terpCampaignSubscriptionLog (CampaignSubscriptionLog_CampaignTarget_ID, CampaignSubscriptionLog_SubscriptionStatus, CampaignSubscriptionLog_Initiator)
VALUES ({(targetId.Id == 0 ? ResolveID.GetResolverString(dbs, targetId.Guid) : targetId.Id.ToString())}, {(int) status}, {BW2GlobalModule.CDBStr(initiator)})");
        }

        /// <summary>
        /// Remarks are converted from RTF to plain text for the event description. The two
        /// cancellation statuses queue an ended event, and every other status queues a started
        /// event.
        /// </summary>
        private static void QueueSubscriptionEvent(DBScript dbs, CampaignTargetData targetData, CampaignData campaignData)
        {
            var eventSource = new CampaignTargetEventSource
            {
                CampaignId = targetData.CampaignId,
                TargetUniqueId = targetData.TargetUniqueId,
                SubscriberUniqueId = targetData.SubscriberUniqueId,
                Email = targetData.Email,
                SubscriptionType = campaignData.SubscriptionType,
                CampaignName = campaignData.Name,
                CampaignDescription = Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(campaignData.Remarks, false)
            };

            var service = ContainerFactory.GetItem<ICampaignTargetEventService>();
            if (targetData.SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationPending ||
                targetData.SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationConfirmed)
            {
                service.QueueSubscriptionEndedToDBScript(dbs, eventSource);
            }
            else
            {
                service.QueueSubscriptionStartedToDBScript(dbs, eventSource);
            }
        }

        /// <summary>
        /// Unchecked and hard deletes go straight to the base handler. For other deletes, the block
        /// depends only on the campaign's newsletter flag, not on the target's status.
        /// </summary>
        public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
        {
            if (DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
            {
                ReflectionInfo.InvokeBaseClass();
                return;
            }
            var campaignTarget = LoadCampaignTargetData(DeleteInfo.Portal, new[] { ItemID }).Single();
            var campaignData = LoadCampaignData(DeleteInfo.Portal, campaignTarget.CampaignId);

            if (campaignData.IsNewsletter)
            {
                throw new InvalidOperationException("Not allowed to delete confirmed campaign targets");
            }

            ReflectionInfo.InvokeBaseClass();
            return;
        }

        /// <summary>
        /// Adds a status-dimension change action under the shared propertychange menu, but only
        /// when that menu exists.
        /// </summary>
        public static void OnAddActionsMenu(SharedActions sharedactions, long ItemID, BusinessObjectInfo boi)
        {
            if (sharedactions.MenuItem.get_KeyExists("propertychange"))
            {
                var propertyChange = sharedactions.MenuItem.get_Item("propertychange");
                var actions = new[]
                {
                    new PropertyChangeActionInfo(
                        "CampaignTarget_Status_Dimension_ID",
                        PropertyChangeActionInfo.ExpansionMode.LoadFromCache)
                };

                sharedactions.AddPropertyChangeActions(propertyChange, ItemID, boi, actions);
            }
        }

        /// <summary>
        /// The opportunities grid always creates an opportunity. The projects grid uses the key of
        /// the selected dropdown entry. When no key is found, the event is still marked handled and
        /// nothing is created.
        /// </summary>
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (string.Equals(e.Name, "MenuItem.NewItem"))
            {
                string boGuid = null;
                if (string.Equals(sender.Name, "TGOpportunities"))
                {
                    e.Handled = true;
                    boGuid = Nortavex.Business.Constants.Projects.Objects.Opportunity.Guid;
                }
                else if (string.Equals(sender.Name, "TGProjects"))
                {
                    e.Handled = true;
                    if (sender.MenuItem.get_Item("NewItem") is DropDownButtonMenuItem item)
                    {
                        boGuid = item.SelectedItem?.Key;
                    }
                }

                if (!string.IsNullOrEmpty(boGuid))
                {
                    CreateFollowUpProject(boGuid);
                }
            }
        }

        /// <summary>
        /// Locks the relations of saved targets in the form, matching the rejection in
        /// OnBeforeSave.
        /// </summary>
        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            if (this.ID != 0 && !this.ReadOnly)
            {
                allRelationPropertyNames.ForEach(x => Properties[x].ReadOnly = true);
            }
        }

        /// <summary>
        /// The campaign is opened for write to create the follow-up from this target's account and
        /// contact. The new item is shown, and the campaign is closed in finally even when creation
        /// throws.
        /// </summary>
        private void CreateFollowUpProject(string projectBusinessObjectGuid)
        {
            var campaign = Portal.OpenTypedItem<Campaign>(this.CampaignId, Constants.Projects.Objects.Campaign.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                var itemUniqueId = campaign.CreateFollowUpProject(
                    projectBusinessObjectGuid,
                    this.Properties["CampaignTarget_Account_ID"].ValueAsInt64,
                    this.Properties["CampaignTarget_AccountContact_ID"].ValueAsInt64
                    );

                OpenItem(itemUniqueId.Id, itemUniqueId.Boid, OpenStyle.Normal).Show();
            }
            finally
            {
                CloseItemIfOpen(campaign);
            }
        }

        /// <summary>
        /// Built from the in-memory properties. Email and language come from services on the
        /// resolved subscriber, and the phone fields stay unset, unlike in the static loader.
        /// </summary>
        private CampaignTargetData LoadCampaignTargetData()
        {
            var uniqueId = this.GetRelatedItemUniqueId(this.Portal);
            return new CampaignTargetData()
            {
                CampaignId = this.CampaignId,
                TargetUniqueId = this.UniqueId,
                SubscriberUniqueId = uniqueId,
                Email = ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(uniqueId),
                LanguageId = ContainerFactory.GetItem<ILanguageService>().GetItemLanguageNumber(uniqueId),
                SubscriptionStatus = this.SubscriptionStatus
            };
        }

        /// <summary>
        /// One query resolves contact data for many targets. Each value is taken from the first
        /// relation that is set and has the value, or is blank. Account email applies only without
        /// a contact, but account phones do not have that condition. Example: a contact with empty
        /// phone and an account phone of 123 yields 123, but a contact with empty email yields a
        /// blank email. Inactive employees are not joined, so they give no email or phone, and the
        /// language comes from the first non-null relation.
        /// </summary>
        public static IReadOnlyList<CampaignTargetData> LoadCampaignTargetData(Portal portal, IEnumerable<long> ids)
        {
            var query = 
$@"SELECT terpCampaignTargets.* 
, CASE WHEN (CampaignTarget_AccountContact_ID IS NOT NULL AND AccountContact_Email1 <> '') THEN AccountContact_Email1
       WHEN (CampaignTarget_Account_ID IS NOT NULL AND CampaignTarget_AccountContact_ID IS NULL AND Account_Email1 <> '') THEN Account_Email1
       WHEN (CampaignTarget_Personnel_ID IS NOT NULL AND Personnel_Default_EmailAccount_ID IS NOT NULL) THEN EmailAccount_Email
       WHEN (CampaignTarget_CampaignSubscriber_ID IS NOT NULL AND CampaignSubscriber_Email <> '') THEN CampaignSubscriber_Email
       ELSE '' END AS EmailAddress
, CASE WHEN (CampaignTarget_AccountContact_ID IS NOT NULL AND AccountContact_Phone1 <> '') THEN AccountContact_Phone1
       WHEN (CampaignTarget_Account_ID IS NOT NULL AND Account_Phone1 <> '') THEN Account_Phone1
       WHEN (CampaignTarget_Personnel_ID IS NOT NULL AND Personnel_Phone1 <> '') THEN Personnel_Phone1
       WHEN (CampaignTarget_CampaignSubscriber_ID IS NOT NULL AND CampaignSubscriber_Phone <> '') THEN CampaignSubscriber_Phone
       ELSE '' END AS PhoneNumber
, CASE WHEN (CampaignTarget_AccountContact_ID IS NOT NULL AND AccountContact_Mobile1 <> '') THEN AccountContact_Mobile1
       WHEN (CampaignTarget_Account_ID IS NOT NULL AND Account_Mobile1 <> '') THEN Account_Mobile1
       WHEN (CampaignTarget_Personnel_ID IS NOT NULL AND Personnel_Mobile1 <> '') THEN Personnel_Mobile1
       WHEN (CampaignTarget_CampaignSubscriber_ID IS NOT NULL AND CampaignSubscriber_Mobile <> '') THEN CampaignSubscriber_Mobile
       ELSE '' END AS MobilePhoneNumber
, COALESCE(AccountContact_Language_Dimension_ID, Account_Language_Dimension_ID, Personnel_Language_Dimension_ID, CampaignSubscriber_Language_Dimension_ID) AS Language_Dimension_ID
FROM terpCampaignTargets
LEFT OUTER JOIN terpAccounts ON CampaignTarget_Account_ID = Account_ID
LEFT OUTER JOIN terpAccountsContacts ON CampaignTarget_AccountContact_ID = AccountContact_ID
LEFT OUTER JOIN terpPersonnels ON (CampaignTarget_Personnel_ID = Personnel_ID AND Personnel_Active = 1)
LEFT OUTER JOIN terpCampaignSubscribers ON CampaignSubscriber_ID = CampaignTarget_CampaignSubscriber_ID
LEFT OUTER JOIN terpEmailAccounts ON Personnel_Default_EmailAccount_ID = EmailAccount_ID
WHERE CampaignTarget_ID IN ({String.Join(", ", ids)})";

            return portal.GetTableNoCacheUpdate(query).GetTableRows()
                .Select(r =>
                {
                    var accountId = r.AsInt64("CampaignTarget_Account_ID");
                    var contactId = r.AsInt64("CampaignTarget_AccountContact_ID");
                    var employeeId = r.AsInt64("CampaignTarget_Personnel_ID");
                    var subscriberId = r.AsInt64("CampaignTarget_CampaignSubscriber_ID");
                    // Throws for a row that has no relation set.
                    var relatedItemUniqueId = GetReleatedItemUniqueId(portal, accountId, contactId, employeeId, subscriberId);

                    return new CampaignTargetData
                    {
                        CampaignId = r.AsInt64("CampaignTarget_Project_ID"),
                        TargetUniqueId = new ItemUniqueId(r.AsInt64("CampaignTarget_ID"), Constants.Projects.Objects.CampaignTarget.Id),
                        SubscriberUniqueId = relatedItemUniqueId,
                        Email = r.AsString("EmailAddress"),
                        LanguageId = r.AsInt64("Language_Dimension_ID"),
                        PhoneNumber = r.AsString("PhoneNumber"),
                        MobilePhoneNumber = r.AsString("MobilePhoneNumber"),
                        SubscriptionStatus = (CampaignTargetSubscriptionStatus)r.AsInt32("CampaignTarget_SubscriptionStatus")
                    };
                })
                .ToList();
        }

        public ItemUniqueId GetRelatedItemUniqueId(Portal portal)
        {
            return GetReleatedItemUniqueId(
                portal: portal,
                accountId: Properties["CampaignTarget_Account_ID"].ValueAsInt64,
                contactId: Properties["CampaignTarget_AccountContact_ID"].ValueAsInt64,
                employeeId: Properties["CampaignTarget_Personnel_ID"].ValueAsInt64,
                subscriberId: Properties["CampaignTarget_CampaignSubscriber_ID"].ValueAsInt64);
        }

        /// <summary>
        /// Precedence is contact, account, employee, then subscriber. The first three ask the
        /// portal for their business object id, while subscribers use a fixed one.
        /// </summary>
        private static ItemUniqueId GetReleatedItemUniqueId(Portal portal, long accountId, long contactId, long employeeId, long subscriberId)
        {
            if (contactId != 0)
            {
                return new ItemUniqueId(contactId, portal.GetItemBOID(contactId));
            }
            else if (accountId != 0)
            {
                return new ItemUniqueId(accountId, portal.GetItemBOID(accountId));
            }
            else if (employeeId != 0)
            {
                return new ItemUniqueId(employeeId, portal.GetItemBOID(employeeId));
            }
            else if (subscriberId != 0)
            {
                return new ItemUniqueId(subscriberId, Constants.Projects.Objects.CampaignSubscriber.Id);
            }
            throw new InvalidOperationException("Campaign target should have relation with account, contact or employee");
        }

        /// <summary>
        /// Maps the current target status dimension to a subscription status through the supplied
        /// mapping, and throws when the mapping lacks it. Events are suppressed for the following
        /// save.
        /// </summary>
        public void ChangeCampaignTargetSubscriptionConfirmationType(ConvertToNewsletterParameters conversionParameters)
        {
            if (!conversionParameters.statusMapping.TryGetValue(this.TargetStatusId, out var newSubscriptionStatus))
            {
                throw new InvalidOperationException($"Subscription status for target status {this.TargetStatusId} not found");
            }

            SetSubscriptionStatus(newSubscriptionStatus, this.Portal.User.DisplayName);
            this.suppressSubscriptionEvents = true;
        }

        /// <summary>
        /// Always clears Active. With forceEndSubscription, it ends the subscription as a confirmed
        /// cancellation and suppresses events. A target already cancelled returns early, so its
        /// status, dates and log stay unchanged.
        /// </summary>
        public void Deactivate(bool forceEndSubscription = false)
        {
            this.Properties["CampaignTarget_Active"].Value = false;

            if (forceEndSubscription)
            {
                if (SubscriptionStatus == CampaignTargetSubscriptionStatus.CancellationConfirmed)
                {
                    // Do not resend unsubscribe confirmation request
                    return;
                }

                SetSubscriptionStatus(
                    CampaignTargetSubscriptionStatus.CancellationConfirmed, 
                    this.Portal.User.DisplayName);

                this.suppressSubscriptionEvents = true;
            }
        }
    }
}
