using static Nortavex.Business.Constants;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Base class for all items.
    /// </summary>
    public abstract class PortalActivityItem : PortalItem
    {
        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        protected PortalActivityItem(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            // These parse methods are virtual and run from the base constructor, before any
            // derived constructor body. Overrides may therefore use only the raw data.
            Importance = ParseImportance(rawDataBase);
            Sensitivity = ParseSensitivity(rawDataBase);
        }

        /// <summary>
        /// Gets the subject.
        /// </summary>
        /// <value>The subject.</value>
        public virtual string Subject => RawData.GetStringRemoveInvalidChars("Activity_Subject");

        /// <summary>
        /// Gets the body.
        /// </summary>
        /// <value>The body.</value>
        public virtual string Body => RawData.GetString("Activity_Remarks");

        /// <summary>
        /// Returns <c>true</c> if the current user has read the item, <c>false</c> if not.
        /// </summary>
        /// <value><c>true</c> if this instance is read; otherwise, <c>false</c>.</value>
        public virtual bool IsRead => RawData.GetLong("ItemRead_Item_ID") != 0;

        /// <summary>
        /// Returns <c>true</c> if the item has been deleted, <c>false</c> if not.
        /// </summary>
        /// <value><c>true</c> if this instance is deleted; otherwise, <c>false</c>.</value>
        public virtual bool IsDeleted => RawData.GetBoolean("Activity_RecycleBin");

        /// <summary>
        /// Gets the importance.
        /// </summary>
        /// <value>The importance.</value>
        public Importance Importance { get; protected set; }

        /// <summary>
        /// Gets the sensitivity.
        /// </summary>
        /// <value>The sensitivity.</value>
        public Sensitivity Sensitivity { get; protected set; }

        /// <summary>
        /// Gets the account id.
        /// </summary>
        /// <value>The account id.</value>
        public virtual long AccountId => RawData.GetLong("Activity_Account_ID");

        /// <summary>
        /// Gets the contact id.
        /// </summary>
        /// <value>The contact id.</value>
        public virtual long ContactId => RawData.GetLong("Activity_AccountContact_ID");

        /// <summary>
        /// Gets the project id.
        /// </summary>
        /// <value>The project id.</value>
        public virtual long ProjectId => RawData.GetLong("Activity_Project_ID");

        /// <summary>
        /// Gets the assigned to personnel id.
        /// </summary>
        /// <value>The assigned to personnel id.</value>
        public virtual long AssignedToPersonnelId => RawData.GetLong("Activity_AssignedTo_Personnel_ID");
        
        /// <summary>
        /// Gets the assigned to team id.
        /// </summary>
        /// <value>The assigned to team id.</value>
        public virtual long AssignedToTeamId => RawData.GetLong("Activity_AssignedTo_Team_ID");

        /// <summary>
        /// Gets the security dimension id.
        /// </summary>
        /// <value>The security dimension id.</value>
        public virtual long PrivateDimensionId => RawData.GetLong("Activity_Private_Dimension_ID");

        /// <summary>
        /// Parses the importance.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        protected virtual Importance ParseImportance(PortalRawDataBase rawDataBase)
        {
            return ParseImportance(rawDataBase.GetLong("Activity_Priority_Dimension_ID"));
        }

        /// <summary>
        /// Parses the importance.
        /// </summary>
        /// <param name="priorityId">The priority id.</param>
        protected Importance ParseImportance(long priorityId)
        {
            // A priority of 0 (unset) counts as Normal. High and VeryHigh both map to High, and
            // every other id maps to Low.
            if (priorityId == Business.Constants.Common.Dimensions.PriorityNormal.Id || priorityId == 0)
                return Connector.Portal.Importance.Normal;
            if (priorityId == Business.Constants.Common.Dimensions.PriorityHigh.Id || priorityId == Business.Constants.Common.Dimensions.PriorityVeryHigh.Id)
                return Connector.Portal.Importance.High;
            return Connector.Portal.Importance.Low;
        }

        /// <summary>
        /// Parses the sensitivity.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        protected virtual Sensitivity ParseSensitivity(PortalRawDataBase rawDataBase)
        {
            return ParseSensitivity(rawDataBase.GetLong("Activity_Private_Dimension_ID"));
        }

        /// <summary>
        /// Parses the sensitivity.
        /// </summary>
        /// <param name="privateId">The private id.</param>
        protected Sensitivity ParseSensitivity(long privateId)
        {
            // Team visibility is treated as Private as well. Everything else is Public.
            if (privateId == Business.Constants.Common.Dimensions.SecurityPrivate.Id || privateId == Business.Constants.Common.Dimensions.SecurityTeam.Id)
                return Connector.Portal.Sensitivity.Private;
            return Connector.Portal.Sensitivity.Public;
        }

        /// <summary>
        /// Converts the Portal free busy status to <see cref="FreeBusyStatus"/> and returns it.
        /// </summary>
        /// <param name="showAsDimensionId"></param>
        /// <returns></returns>
        protected FreeBusyStatus GetFreeBusyStatus(long showAsDimensionId)
        {
            // Any unrecognised show-as id, including 0, maps to Busy.
            if (showAsDimensionId == Activities.Dimensions.AppointmentShowAsTentative.Id)
                return FreeBusyStatus.Tentative;
            if (showAsDimensionId == Activities.Dimensions.AppointmentShowAsFree.Id)
                return FreeBusyStatus.Free;
            if (showAsDimensionId == Activities.Dimensions.AppointmentShowAsOutOfOffice.Id)
                return FreeBusyStatus.OutOfOffice;
            return FreeBusyStatus.Busy;
        }

        /// <summary>
        /// Converts the Portal task state to <see cref="TaskStatus"/> and returns it.
        /// </summary>
        /// <param name="rawDataBase"></param>
        /// <returns></returns>
        protected static TaskStatus ParseTaskStatus(PortalRawDataBase rawDataBase)
        {
            // Any state other than Completed or Inbox, including 0, maps to InProgress.
            var taskStatusId = rawDataBase.GetLong("Activity_Status_Dimension_ID");

            if (taskStatusId == Activities.Dimensions.TaskStatusCompleted.Id)
                return TaskStatus.Completed;
            if (taskStatusId == Activities.Dimensions.TaskStatusInbox.Id)
                return TaskStatus.NotStarted;
            return TaskStatus.InProgress;
        }
    }
}
