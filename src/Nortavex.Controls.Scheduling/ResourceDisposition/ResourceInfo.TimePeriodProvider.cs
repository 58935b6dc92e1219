/*
 * Gives each resource a settable provider of its time periods.
 */
namespace Nortavex.Controls.ResourceDisposition
{
    public partial class ResourceInfo : BaseEntityInfo
    {
        public IResourceTimePeriodProvider TimePeriodProvider { get; set; }
    }
}
