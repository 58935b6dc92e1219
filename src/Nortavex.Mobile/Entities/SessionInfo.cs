/*
 * Serializable session data named SessionData, holding per-type item counts, the user's id, name
 * and locale, and server and client version values. Every member carries an explicit Order, so
 * elements are written in that numeric order, 1 to 13, and a member added without Order would be
 * written before all of them.
 */
using System;
using System.Runtime.Serialization;

namespace Nortavex.Mobile.Entities
{
    [DataContract(Name = "SessionData", Namespace = "")]
    public class SessionInfo
    {
        [DataMember(Order = 1)]
        public Int32 appointmentCount;
        [DataMember(Order = 2)]
        public Int32 emailCount;
        [DataMember(Order = 3)]
        public string id;
        [DataMember(Order = 4)]
        public Int32 taskCount;
        [DataMember(Order = 5)]
        public Int32 telephoneCallCount;
        [DataMember(Order = 6)]
        public string salt;
        [DataMember(Order = 7)]
        public Int64 userId;
        [DataMember(Order = 8)]
        public String userLocale;
        [DataMember(Order = 9)]
        public String userName;
        [DataMember(Order = 10)]
        public Int32 teamemailCount;
        [DataMember(Order = 11)]
        public Int32 serverVersion;
        [DataMember(Order = 12)]
        public string serverVersionNumber;
        [DataMember(Order = 13)]
        public string latestClientVersion;
    }
}
