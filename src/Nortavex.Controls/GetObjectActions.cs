/*
 * Event argument named "GetObjectActions" whose typed properties read and write base indexer
 * entries by key; ActionsObjectInfo pairs object info with an item id.
 */
using System.Collections;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
	public class GetObjectActions: ControlEventArg
	{
		public GetObjectActions(): base("GetObjectActions", null)
		{}

		public long ItemId
		{
			// An unset entry is null, and unboxing it to long throws.
			get { return (long)this["ItemId"]; }
			set { this["ItemId"] = value;     }
		}    
		
		public Hashtable Items
		{
			get { return (Hashtable)this["Items"]; }
			set { this["Items"] = value;           }
		}    
		
		public bool SuppessActions
		{
			// A missing entry reads as false.
			get { return this["SuppressActions"] == null ? false : (bool)this["SuppressActions"]; }
			set { this["SuppressActions"] = value; }
		}    
	}
	
	
	public class ActionsObjectInfo
	{
		public OblaTec.BW2Browser.Infos.BusinessObjectInfo BusinessObjectInfo;
		public long ItemId;
	}
}
