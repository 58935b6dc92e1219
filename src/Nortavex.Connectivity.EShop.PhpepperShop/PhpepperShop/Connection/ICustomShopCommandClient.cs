namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
    /// <summary>
    /// A shop command client that another part registers in the container; when one is registered,
    /// it serves <see cref="IShopCommandClient"/> in place of the built-in HTTP client.
    /// </summary>
    public interface ICustomShopCommandClient : IShopCommandClient
    {
    }
}
