namespace Nortavex.Business.EmailAccountInfos
{
    public enum EmailPurpose : byte
    {
        /// <summary>
        /// The purpose of the email decides which account data applies to it.
        /// </summary>
        NewEmail,
        ForwardAndReply,
        Readonly,

        // Names under which callers know the same purposes.
        New = NewEmail,
        NewMail = NewEmail,
        Forward = ForwardAndReply
    }
}
