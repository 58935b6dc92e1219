namespace Nortavex.Controls.ResourceDisposition.RentalObject
{
    /// <summary>
    /// The disposition view of rental object usages over their resources.
    /// </summary>
    public interface IRentalObjectDispositionView : IResourceDispositionView<ResourceInfo, RentalObjectUsageInfo>
    {
    }
}
