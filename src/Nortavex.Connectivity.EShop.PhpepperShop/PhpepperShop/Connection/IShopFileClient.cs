/*
 * Declares a disposable file client that connects with a URL, a user name and a SecureString
 * password. Once connected, it uploads byte arrays to paths, checks whether a path exists,
 * downloads into a stream the caller supplies, deletes files and lists a directory's items.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
    using System;
    using System.Security;
    using System.Collections.Generic;
    using System.IO;

    public interface IShopFileClient : IDisposable
    {
        void Connect(string url, string user, SecureString securePassword);
        void UploadFile(string path, byte[] data);
        bool CheckFileExists(string path);
        void DownloadFile(string path, Stream stream);
        void DeleteFile(string path);
        IEnumerable<FtpDirectoryItem> ListDirectory(string path);
    }
}
