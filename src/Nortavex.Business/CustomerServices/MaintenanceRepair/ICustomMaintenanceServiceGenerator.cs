namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    /// <summary>A customer's own IMaintenanceServiceGenerator that another part registers in the container; when one is
    /// registered, Startup serves IMaintenanceServiceGenerator with it in place of the built-in one.</summary>
    public interface ICustomMaintenanceServiceGenerator : OblaTec.BusinessSuite.IMaintenanceServiceGenerator
    {
    }
}
