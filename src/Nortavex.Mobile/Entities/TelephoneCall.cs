/*
 * Carries one telephone call under the contract name "item". It has the same fields as a task plus
 * the phone number, and the same explicit IEntity members mapping to id and modified.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "item")]
	public class TelephoneCall : WS.Entities.IEntity
	{
		[DataMember]
		public long id;
		[DataMember]
		public string subject;
		[DataMember]
		public long responsibleId;
		[DataMember]
		public string responsibleName;
		[DataMember]
		public string phone;
		[DataMember]
		public long date;
		[DataMember]
		public long notification;
		[DataMember]
		public string remarks;
		[DataMember]
		public long addressId;
		[DataMember]
		public string addressName;
		[DataMember]
		public string addressSubName;
		[DataMember]
		public long contactId;
		[DataMember]
		public string contactName;
		[DataMember]
		public long projectId;
		[DataMember]
		public string projectName;
		[DataMember]
		public int attachmentCount;
		[DataMember]
		public long privateId;
		[DataMember]
		public string privateName;
		[DataMember]
		public bool isClosed;
		[DataMember]
		public long modified;
		/// <summary>
		/// Ordered members follow every unordered one on the wire, so these three come last
		/// whatever their names.
		/// </summary>
		[DataMember(Order = 1)]
		public WS.Entities.ExtendedProperties extProperties;

		[DataMember(Order = 2)]
		public long projectTaskId;
		[DataMember(Order = 3)]
		public string projectTaskName;
		#region IEntity Members

		/// <summary>
		/// As an explicit implementation, PrimeId and PrimeModified are reachable only through an
		/// IEntity reference.
		/// </summary>
		long WS.Entities.IEntity.PrimeId
		{
			get { return id; }
		}

		long WS.Entities.IEntity.PrimeModified
		{
			get { return modified; }
		}
		#endregion
	}
}
