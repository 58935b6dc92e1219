using System.Runtime.InteropServices;

namespace mshtml
{
    /// <summary>
    /// COM interop: the base document interface of IHTMLDocument2; none of its own members is
    /// called here.
    /// </summary>
    [TypeIdentifier]
    [ComImport]
    [Guid("626fc520-a41e-11cf-a731-00a0c9082637")]
    public interface IHTMLDocument
    {
    }
}
