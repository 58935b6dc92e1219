/*
 * Defines the serializable shape of a list of email accounts: EmailAccounts is a plain list of
 * EmailAccount records that is written under the collection name items. Each record is an item
 * contract with no namespace, and its members are emitted in their Order values.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Runtime.Serialization;
using Nortavex.WS.Entities;

namespace Nortavex.Mobile.Entities
{
    // USR EMAILACCOUNT ACTIVITY LIST ======================================================================================
    [CollectionDataContract(Name = "items", Namespace = "")]
    public class EmailAccounts : List<EmailAccount> { }

    [DataContract(Name = "item", Namespace = "")]
    public class EmailAccount
    {
        [DataMember(Order = 1)]
        public string email;

        /// <summary>
        /// IsRequired = false lets a payload leave this member out, and it then keeps the bool
        /// default of false.
        /// </summary>
        [DataMember(Order = 2, IsRequired = false)]
        public bool isDefault;

        [DataMember(Order = 3)]
        public long privateId;
        [DataMember(Order = 4)]
        public string privateName;
        [DataMember(Order = 5)]
        public long teamId;
        [DataMember(Order = 6)]
        public string teamName;
        [DataMember(Order = 7)]
        public bool isTeamAccount;
    }
}
