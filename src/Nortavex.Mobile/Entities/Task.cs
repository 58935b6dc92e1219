/*
 * Carries one task as a flat data contract named "item". It holds ids paired with display names
 * for the responsible person, address, contact, project and project task, plus dates, a
 * notification value, remarks, an attachment count, a closed flag and extended properties. The
 * explicit IEntity members expose id and modified as its generic identity and change stamp.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "item")]
	public class Task : WS.Entities.IEntity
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
		/// Members with Order 1 to 3 serialize after all unordered members, which come first in
		/// alphabetical order; appending new fields this way keeps the existing wire order.
		/// </summary>
		[DataMember(Order = 1)]
		public WS.Entities.ExtendedProperties extProperties;

		[DataMember(Order = 2)]
		public long projectTaskId;
		[DataMember(Order = 3)]
		public string projectTaskName;
		#region IEntity Members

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
