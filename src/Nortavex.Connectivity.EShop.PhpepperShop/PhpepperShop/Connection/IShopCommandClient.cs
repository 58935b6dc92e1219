/*
 * Declares a disposable client that connects with a URL, a user name and a SecureString password,
 * then executes shop commands addressed by URL.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
    using System;
    using System.Security;

    public interface IShopCommandClient : IDisposable
    {
        void Connect(string url, string user, SecureString securePassword);
        void ExecuteShopCommand(string url);
    }
}
