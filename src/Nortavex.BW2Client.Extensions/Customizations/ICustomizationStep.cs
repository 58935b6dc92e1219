/*
 * Base contract that gives every customization step a numeric Id.
 */
namespace Nortavex.BW2Client.Extensions.Customizations
{
    public interface ICustomizationStep
    {
        long Id { get; }
    }
}
