namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>A customer's own IServiceSchedule that another part registers in the container; when one is
    /// registered, Startup serves IServiceSchedule with it in place of the built-in one.</summary>
    public interface ICustomServiceSchedule : IServiceSchedule
    {
    }
}
