/*
 * Declares the COM anchor element interface by its GUID, exposing blur and a read-write href
 * string.
 */
using System;
using System.Reflection;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace mshtml
{
    /// <summary>
    /// ComImport with the Guid binds this to that COM interface, and TypeIdentifier lets it match
    /// other declarations of it through type equivalence.
    /// </summary>
    [TypeIdentifier]
    [ComImport]
    [DefaultMember("href")]
    [Guid("3050f1da-98b5-11cf-bb82-00aa00bdce0b")]
    public interface IHTMLAnchorElement
    {
        /// <summary>
        /// InternalCall with the Runtime code type means there is no managed body; each call goes
        /// to the COM object.
        /// </summary>
        [DispId(-2147416110)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void blur();
        /// <summary>
        /// DispId 0 makes href the default member, matching DefaultMember above, and BStr
        /// marshaling converts between string and BSTR in both directions.
        /// </summary>
        [DispId(0)]
        string href
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
