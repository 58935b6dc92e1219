namespace Nortavex.Business.Common
{
    /// <summary>
    /// Subject and body of an e-mail to send (campaign, booking and meeting messages, the reply
    /// of an e-mail rule). E-mail rules keep it as XML, so it has a parameterless constructor.
    /// </summary>
    public class EmailMessageContent
    {
        public EmailMessageContent()
        {
        }

        public EmailMessageContent(string subject, string body)
        {
            Subject = subject;
            Body = body;
        }

        public string Subject { get; set; }

        public string Body { get; set; }
    }
}
