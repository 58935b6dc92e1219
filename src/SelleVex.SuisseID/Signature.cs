using System;

namespace SelleVex.SuisseID
{
    /// <summary>
    /// A signature handed to Document.AddSignature; it holds the native library's signature object.
    /// </summary>
    public class Signature
    {
        internal IntPtr handle;
    }
}
