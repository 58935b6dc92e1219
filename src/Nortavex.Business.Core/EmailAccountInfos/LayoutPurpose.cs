/*
 * Lists layout purposes as byte values: new email is 0 and forward-and-reply is 1.
 */
namespace Nortavex.Business.EmailAccountInfos
{
    public enum LayoutPurpose : byte
    {
        NewEmail,
        ForwardAndReply
    }
}
