// Stand-in for Windows.Security.Cryptography (no registry serves it): the members the parts call.
using System;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Storage.Streams;

namespace Windows.Security.Cryptography
{
    public static class CryptographicBuffer
    {
        public static IBuffer DecodeFromBase64String(string value)
        {
            return Convert.FromBase64String(value).AsBuffer();
        }

        public static string EncodeToBase64String(IBuffer buffer)
        {
            return Convert.ToBase64String(buffer.ToArray());
        }
    }
}
