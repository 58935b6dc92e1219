/*
 * Contract for a menu action link that exposes its URI.
 */
namespace Nortavex.BW2Client.Extensions.MenuActions
{
    public interface IMenuActionsItemLink
    {
        string URI { get; }
    }
}
