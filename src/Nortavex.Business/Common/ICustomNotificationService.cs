namespace Nortavex.Business.Common
{
    /// <summary>A customer's own IBusinessNotificationService that another part registers in the container; when one is
    /// registered, Startup serves IBusinessNotificationService with it in place of the built-in one.</summary>
    public interface ICustomNotificationService : IBusinessNotificationService
    {
    }
}
