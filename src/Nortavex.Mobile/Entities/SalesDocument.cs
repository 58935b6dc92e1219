/*
 * Flat, serializable form of a sales document, filled by ConvertToMobileEntity from the service
 * entity with each link reduced to an id and a name. Members are written as children of an element
 * named item, under the empty namespace.
 */
using System;
using System.Runtime.Serialization;

namespace Nortavex.Mobile.Entities
{
    [DataContract(Name = "item", Namespace = "")]
    public class SalesDocument
    {
        [DataMember]
        public Int64 id;
        [DataMember]
        public Int64 modified;

        [DataMember]
        public Int64 number;
        /// <summary>
        /// Null when the service had no date or DateTime.MinValue; otherwise the value carries
        /// DateTimeKind.Local, as does yourDate.
        /// </summary>
        [DataMember]
        public DateTime? date;
        [DataMember]
        public string subject;

        [DataMember]
        public Int64 responsibleId;
        [DataMember]
        public string responsibleName;
        [DataMember]
        public Int64 addressId;
        [DataMember]
        public string addressName;
        [DataMember]
        public string addressSubName;
        [DataMember]
        public Int64 projectId;
        [DataMember]
        public string projectName;
        [DataMember]
        public string yourReference;
        [DataMember]
        public DateTime? yourDate;

        [DataMember]
        public Int64 editStatusId;
        [DataMember]
        public string editStatusName;
        /// <summary>
        /// Both amounts are copied from the service unchanged.
        /// </summary>
        [DataMember]
        public decimal amountTotal;
        [DataMember]
        public decimal amountBeforeTax;
    }
}
