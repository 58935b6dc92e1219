/*
 * Declares the COM selection object interface by its GUID; createRange returns a range, and type
 * gives the selection kind as a string.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace mshtml
{
    [TypeIdentifier]
    [Guid("3050f25a-98b5-11cf-bb82-00aa00bdce0b")]
    [ComImport]
    public interface IHTMLSelectionObject
    {
        /// <summary>
        /// The range comes back as a plain IDispatch object, and casting it to IHTMLTxtRange works
        /// when the COM object supports that interface.
        /// </summary>
        [DispId(0x3e9)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        object createRange();
        [DispId(0x3ec)]
        string type
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0x3ec)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }
}
