/*
 * A send outcome that can only be built through its factory methods, because both setters are
 * private. Success gives CanSend true with no message; Error gives CanSend false with a message,
 * and a plain string is first wrapped in a LocalizableMessage.
 */
namespace Nortavex.Business.CRM.Email
{
    public class CanSendResults
    {
        public static CanSendResults Success()
        {
            return new CanSendResults { CanSend = true };
        }

        public static CanSendResults Error(string message)
        {
            return Error(new LocalizableMessage(message));
        }

        public static CanSendResults Error(LocalizableMessage message)
        {
            return new CanSendResults { CanSend = false, ErrorMessage = message };
        }

        public bool CanSend { get; private set; }
        public LocalizableMessage ErrorMessage { get; private set; }
    }
}
