/*
 * Task progress states; NotStarted is zero and therefore the default.
 */
namespace Nortavex.Connector.Portal
{
    public enum TaskStatus
    {
        NotStarted,
        InProgress,
        Completed
    }
}
