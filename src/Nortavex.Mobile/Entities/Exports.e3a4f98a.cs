/*
 * Describes an employee record that is serialized as an item contract with no namespace. No member
 * sets an Order, so the serializer emits the five fields alphabetically.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Runtime.Serialization;
using Nortavex.WS.Entities;

namespace Nortavex.Mobile.Entities
{
    /// <summary>
    /// USR EMPLOYEES
    /// </summary>
    [DataContract(Name = "item", Namespace = "")]
    public class Employee
    {
        [DataMember]
        public long id;

        [DataMember]
        public string firstName;

        [DataMember]
        public string lastName;

        [DataMember]
        public string defaultEmail;

        [DataMember]
        public long modified;
    }
}
