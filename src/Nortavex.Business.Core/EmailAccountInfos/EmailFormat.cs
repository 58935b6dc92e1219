/*
 * Lists email formats as byte values: HTML is 0 and plain text is 1.
 */
namespace Nortavex.Business.EmailAccountInfos
{
    public enum EmailFormat : byte
    {
        Html,
        PlainText
    }
}
