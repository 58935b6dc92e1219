/*
 * Declares the COM HTML document interface by its GUID, extending IHTMLDocument, with the
 * selection object and execCommand.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace mshtml
{
    [TypeIdentifier]
    [ComImport]
    [Guid("332c4425-26cb-11d0-b483-00c04fd90119")]
    public interface IHTMLDocument2 : IHTMLDocument
    {
        /// <summary>
        /// The selection comes back as a COM interface pointer wrapped as IHTMLSelectionObject.
        /// </summary>
        [DispId(0x3f5)]
        IHTMLSelectionObject selection
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(0x3f5)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        /// <summary>
        /// cmdID is passed as a BSTR, showUI is optional and false by default, and value is
        /// optional and passed as a VARIANT; the call returns a bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(0x429)]
        bool execCommand([In, MarshalAs(UnmanagedType.BStr)] string cmdID, [Optional, DefaultParameterValue(false), In] bool showUI, [Optional, MarshalAs(UnmanagedType.Struct), In] object value);
    }
}
