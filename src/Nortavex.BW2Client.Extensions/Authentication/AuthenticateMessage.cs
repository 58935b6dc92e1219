/*
 * Sends a user name and password hash through the portal's message transport and reads back either
 * an error or the user ID.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Messages;
using OblaTec.BW2Global;
using OblaTec.BW2Global.Transport;
using System.IO;

namespace Nortavex.BW2Client.Extensions.Authentication
{
    internal class AuthenticateMessage : Message
    {
        private readonly string userName;
        private readonly string passwordHash;
        private const int timeout = 10000;

        public AuthenticateMessage(Portal portal, string userName, string passwordHash) : base(MessageID.AuthenticateMessageID, portal)
        {
            this.userName = userName;
            this.passwordHash = passwordHash;
        }

        /// <summary>
        /// Keeps its default of 0 unless a reply with status 0 has been read.
        /// </summary>
        public long UserId { get; private set; }

        protected override int Timeout()
        {
            return timeout;
        }

        protected override void OnRequest(BinaryWriter writer)
        {
            writer.Write(userName);
            writer.Write(passwordHash);
        }

        /// <summary>
        /// Field order must match the server reply after the base part: a status byte, then a
        /// message string when it is nonzero or an Int64 user ID when it is zero. For example,
        /// status 3 with message "Locked" throws "Locked (3)".
        /// </summary>
        protected override void OnResponse(BinaryReader reader)
        {
            base.OnResponse(reader);

            var res = reader.ReadByte();
            if (res != 0)
            {
                var msg = reader.ReadString();
                throw new BW2SecurityException($"{msg} ({res})");
            }

            UserId = reader.ReadInt64(); // Read user ID
        }
    }
}
