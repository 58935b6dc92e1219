/*
 * Requests a login challenge for a user on a named computer over the portal's message transport;
 * the request carries the portal GUID, user name and computer name, and the reply holds one
 * challenge string exposed through Challenge.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Messages;
using OblaTec.BW2Global.Transport;
using System.IO;

namespace Nortavex.BW2Client.Extensions.Authentication
{
    public class WindowsHelloAuthenticationMessage : Message
    {
        private readonly string userName;
        private readonly string computerName;
        public string Challenge { get; set; }

        public WindowsHelloAuthenticationMessage(Portal portal, string userName, string computerName) : base(MessageID.ReguestChallenge, portal)
        {
            this.userName = userName;
            this.computerName = computerName;
        }

        protected override int Timeout()
        {
            return 5000;
        }

        /// <summary>
        /// Field order is fixed: portal GUID, user name, computer name.
        /// </summary>
        protected override void OnRequest(BinaryWriter writer)
        {
            writer.Write(Portal.GUID);
            writer.Write(userName);
            writer.Write(computerName);
        }

        protected override void OnResponse(BinaryReader reader)
        {
            base.OnResponse(reader);

            var challenge = reader.ReadString(); // Read the string Challenge for the user

            // An empty reply leaves Challenge at its previous value, which is null unless it was
            // set from outside.
            if (!string.IsNullOrEmpty(challenge))
            {
                this.Challenge = challenge;
            }
        }
    }
}
