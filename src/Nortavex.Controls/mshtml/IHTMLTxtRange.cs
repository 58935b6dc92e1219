/*
 * Declares the COM text range interface by its GUID, with read-only htmlText and read-write text,
 * both marshaled as BSTR.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace mshtml
{
    [TypeIdentifier]
    [ComImport]
    [Guid("3050f220-98b5-11cf-bb82-00aa00bdce0b")]
    public interface IHTMLTxtRange
    {
        /// <summary>
        /// htmlText has only a getter here, so markup can be read but not set through this
        /// interface.
        /// </summary>
        [DispId(0x3eb)]
        string htmlText
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0x3eb)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        /// <summary>
        /// Setting text passes the new string in as a BSTR; the getter and setter share one DispId.
        /// </summary>
        [DispId(0x3ec)]
        string text
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0x3ec)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0x3ec)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
