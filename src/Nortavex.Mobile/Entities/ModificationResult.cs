/*
 * Serializable pair of a record id and an Int64 date, written as an element named result.
 */
using System;
using System.Runtime.Serialization;

namespace Nortavex.Mobile.Entities
{
    [DataContract(Name = "result", Namespace = "")]
    public class ModificationResult
    {
        [DataMember]
        public Int64 id;
        [DataMember]
        public Int64 date;
    }
}
