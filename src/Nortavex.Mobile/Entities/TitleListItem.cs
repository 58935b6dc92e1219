/*
 * Represents one row of a list: id, name, optional sub-name, modification stamp and icon. Equality
 * and hashing rest on type and id only.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	/// <summary>
	/// KnownType lets a serialized list carry DefaultedTitleListItem entries under their own
	/// contract.
	/// </summary>
	[KnownType(typeof(DefaultedTitleListItem))]
	[DataContract(Namespace = "", Name = "item")]
	public class TitleListItem
	{
		[DataMember]
		public long id;
		[DataMember]
		public string name;
		[DataMember]
		public string subName;
		[DataMember]
		public long modified;
		/// <summary>
		/// With EmitDefaultValue false, icon is left out of the output while it is null.
		/// </summary>
		[DataMember(Order = 1, EmitDefaultValue = false)]
		public string icon;

		public TitleListItem(long id, string name, long modified) : this(id, name, null, modified)
		{
		}

		public TitleListItem(long id, string name, string subName, long modified)
		{
			this.id = id;
			this.name = name;
			this.subName = subName;
			this.modified = modified;
		}

		public override bool Equals(object obj)
		{
			// The exact type check means an item never equals a DefaultedTitleListItem with the
			// same id.
			if (obj == null || GetType() != obj.GetType())
			{
				return false;
			}

			TitleListItem other = (TitleListItem)obj;
			return this.id == other.id;
		}

		public override int GetHashCode()
		{
			// The int cast keeps the low 32 bits in the default unchecked context, so id
			// 4294967297 hashes to 1, and ids -5 and 5 share the hash 5.
			return (int)Math.Abs(this.id);
		}
	}
}
