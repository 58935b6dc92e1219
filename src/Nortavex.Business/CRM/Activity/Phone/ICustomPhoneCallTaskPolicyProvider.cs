namespace Nortavex.Business.CRM.Activity.Phone
{
    /// <summary>A customer's own IPhoneCallTaskPolicyProvider that another part registers in the container; when one is
    /// registered, Startup serves IPhoneCallTaskPolicyProvider with it in place of the built-in one.</summary>
    public interface ICustomPhoneCallTaskPolicyProvider : IPhoneCallTaskPolicyProvider
    {
    }
}
