/*
 * Three importance levels; Low is zero and therefore the default.
 */
namespace Nortavex.Connector.Portal
{
    public enum Importance
    {
        Low,
        Normal,
        High,
    }
}
