namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
    /// <summary>
    /// A shop file client that another part registers in the container; when one is registered, it
    /// serves <see cref="IShopFileClient"/> in place of the built-in FTP client.
    /// </summary>
    public interface ICustomShopFileClient : IShopFileClient
    {
    }
}
