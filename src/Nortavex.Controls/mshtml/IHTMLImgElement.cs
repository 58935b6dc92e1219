using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace mshtml
{
    /// <summary>
    /// COM interop type of an image element of the browser's document; the viewer only tests a
    /// DOM element for it, so it declares no members. The Guid must match the COM interface.
    /// </summary>
    [TypeIdentifier]
    [ComImport]
    [Guid("3050f240-98b5-11cf-bb82-00aa00bdce0b")]
    public interface IHTMLImgElement
    {
    }
}
