namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>A customer's own IMaintenanceServiceScheduler that another part registers in the container; when one is
    /// registered, Startup serves IMaintenanceServiceScheduler with it in place of the built-in one.</summary>
    public interface ICustomMaintenanceServiceScheduler : IMaintenanceServiceScheduler
    {
    }
}
