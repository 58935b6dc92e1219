namespace Nortavex.Business.CRM.Cases
{
    /// <summary>A customer's own IMaintenanceTaskToChecklistConverter that another part registers in the container; when one is
    /// registered, Startup serves IMaintenanceTaskToChecklistConverter with it in place of the built-in one.</summary>
    public interface ICustomMaintenanceTaskToChecklistConverter : IMaintenanceTaskToChecklistConverter
    {
    }
}
