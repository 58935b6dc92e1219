/*
 * One parameterless Execute call that returns a bool.
 */
namespace Nortavex.Business.Job
{
    public interface IPortalHealthMonitoringService
    {
        bool Execute();
    }
}
