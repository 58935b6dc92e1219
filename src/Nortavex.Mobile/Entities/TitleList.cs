/*
 * Serializes as an "items" collection of title list items and adds shortcuts that build an item
 * from its parts.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[CollectionDataContract(Namespace = "", Name = "items")]
	public class TitleList : List<TitleListItem>
	{
		/// <summary>
		/// Goes through the three-argument item constructor, so subName stays null.
		/// </summary>
		public void Add(long id, string name, long modified)
		{
			base.Add(new TitleListItem(id, name, modified));
		}

		public void Add(long id, string name, string subName, long modified)
		{
			base.Add(new TitleListItem(id, name, subName, modified));
		}
	}
}
