/*
 * Extends the list row with a default flag, serialized under the contract name "defaulteditem", so
 * a list entry can say whether it is the default.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "defaulteditem")]
	public class DefaultedTitleListItem : TitleListItem
	{
		/// <summary>
		/// IsRequired=false lets incoming data omit the flag, and the field then stays false.
		/// </summary>
		[DataMember(IsRequired=false)]
		public bool isDefault;

		/// <summary>
		/// The four-argument form passes isDefault as false.
		/// </summary>
		public DefaultedTitleListItem(long id, string name, string subName, long modified) : this(id, name, subName, modified, false)
		{
		}

		public DefaultedTitleListItem(long id, string name, string subName, long modified, bool isDefault) : base(id, name, subName, modified)
		{
			this.isDefault = isDefault;
		}
	}
}
