/*
 * Holds the ids that LoadTargets produces and FillProperties and GetExistanceSqlConditions read
 * for each kind of campaign target. Every subclass has two constructors: one that also takes an
 * existing target's Id, and one without it that leaves the base Id at 0.
 */
namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    public abstract class TargetInfo
    {
        /// <summary>
        /// Assigned only by the id-taking constructor; the parameterless one leaves it at 0.
        /// </summary>
        public readonly long Id;

        public TargetInfo(long id)
        {
            this.Id = id;
        }

        public TargetInfo()
        {
        }
    }

    public class AccountTargetInfo : TargetInfo
    {
        public readonly long AccountId;

        public AccountTargetInfo(long id, long accountId)
            : base(id)
        {
            this.AccountId = accountId;
        }

        public AccountTargetInfo(long accountId)
        {
            this.AccountId = accountId;
        }
    }

    /// <summary>
    /// Carries both ids, since a contact target also belongs to an account.
    /// </summary>
    public class AccountContactTargetInfo : TargetInfo
    {
        public readonly long AccountId;
        public readonly long AccountContactId;

        public AccountContactTargetInfo(long id, long accountId, long contactId)
            : base(id)
        {
            this.AccountId = accountId;
            this.AccountContactId = contactId;
        }

        public AccountContactTargetInfo(long accountId, long contactId)
        {
            this.AccountId = accountId;
            this.AccountContactId = contactId;
        }
    }

    public class EmployeeTargetInfo : TargetInfo
    {
        public readonly long EmployeeId;

        public EmployeeTargetInfo(long id, long employeeId)
            : base(id)
        {
            this.EmployeeId = employeeId;
        }

        public EmployeeTargetInfo(long employeeId)
        {
            this.EmployeeId = employeeId;
        }
    }

    public class SubscriberTargetInfo : TargetInfo
    {
        /// <summary>
        /// Set from the second argument of the two-argument constructor or the single argument of
        /// the other one.
        /// </summary>
        public readonly long subscriberId;
        public SubscriberTargetInfo(long id, long employeeId) : base(id)
        {
            this.subscriberId = employeeId;
        }
        public SubscriberTargetInfo(long employeeId)
        {
            this.subscriberId = employeeId;
        }
    }
}
