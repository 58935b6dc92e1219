namespace Nortavex.Controls.ResourceDisposition.ServiceOrder
{
    /// <summary>
    /// The disposition view of service orders over their resources.
    /// </summary>
    public interface IServiceOrderDispositionView : IResourceDispositionView<ResourceInfo, ServiceOrderInfo>
    {
    }
}
